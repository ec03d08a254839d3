' Shows an ImageData image inside a WinForms user control, with zoom, scrolling, flips and an
' optional centre cross. Loading goes through setView, which builds an ImageData.View, renders it
' with a screen transfer function and then assigns Zoom. The Zoom setter stores the factor in
' zoomF and calls Refresh. Refresh lays out the canvas and scrollbars and derives the source
' rectangle srcx/srcy/srcw/srch that canvas_Paint copies from the view bitmap. viewPoint, the
' image point kept at the canvas centre, is updated by the scrollbars and MoveImage and read by
' Refresh, so the same region stays in view after a zoom or resize. Mouse down, move and up on the
' canvas are re-raised with coordinates converted by ViewToImage, so handlers receive image
' pixels.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports ImageData.View

''' <summary>
''' The events declared below hide the inherited ones of the same names, so handlers attached to
''' this control receive what the canvas handlers re-raise, not the UserControl's own events.
''' </summary>
Public Class ViewBox
    Inherits UserControl

#Region "eventi"
    Event DoubleClick(sender As Object, e As EventArgs)
    Event GiveFeedback(sender As Object, e As GiveFeedbackEventArgs)
    ''' <summary>
    ''' Raised only for the left button; X and Y carry image coordinates.
    ''' </summary>
    Event MouseDown(sender As Object, e As MouseEventArgs)
    Event MouseEnter(sender As Object, e As EventArgs)
    Event MouseLeave(sender As Object, e As EventArgs)
    Event MouseMove(sender As Object, e As MouseEventArgs)
    Event MouseUp(sender As Object, e As MouseEventArgs)
    Event Paint(sender As Object, e As PaintEventArgs)
    ''' <summary>
    ''' Raised by the Zoom setter only when the new factor differs from the previous one.
    ''' </summary>
    Event Zoomed(sender As Object, Zoom As Double)

    ''' <summary>
    ''' Fills the client area except where the scrollbars sit; all drawing and mouse input goes
    ''' through it.
    ''' </summary>
    Private WithEvents canvas As PanelDoubleBuffered 'zona di disegno del bmp
#End Region

#Region "private members"
    ''' <summary>
    ''' optimalZoom scales the system working area by this fraction when AutoResizeForm is set and
    ''' the zoom is 0.
    ''' </summary>
    Public Const WorkingareaUtilization As Double = 0.75 'frazione area di lavoro utilizzata (vedi OptimalZoom)
    ''' <summary>
    ''' While set, ViewBox_SizeChanged skips Refresh, because setView and the form resizing in the
    ''' Zoom setter change the size in the middle of setup.
    ''' </summary>
    Private creating As Boolean 'true durante la costruzione della vista
    ''' <summary>
    ''' Image-sized rectangle inset by half of SearchBox on each side; for example, a 1000x800 view
    ''' with SearchBox 32 gives (16,16,968,768).
    ''' </summary>
    Private clickZone As Rectangle
    Private cross_ As Boolean
    ''' <summary>
    ''' True when this control built the image itself; Clear disposes the image only in that case.
    ''' </summary>
    Private imageDisposalFlag As Boolean
    Private imageP As Point 'copia del punto centrale dell'immagine sorgente
    Private filename_ As String 'filename dell'immagine sorgente
    Private WithEvents hscb As HScrollBar 'scrollbar orizzontale
    Private prntForm As Form
    Private refreshing As Boolean
    ''' <summary>
    ''' Passed with TargetBackground_ to every ScreenTransferFunction built by setView and Render().
    ''' </summary>
    Private ShadowsClipping_ As Double = -1.25
    Private srch As Integer 'altezza dell'immagine visualizzata sorgente dopo lo zoom
    Private srcw As Integer 'larghezza dell'immagine visualizzata sorgente dopo lo zoom
    ''' <summary>
    ''' srcx and srcy are view-bitmap pixels: the scrollbar value in scaled pixels divided by zoomF.
    ''' </summary>
    Private srcx As Integer 'coordinata x del punto sorgente corrispondente a 0 (spostamento orizzontale)
    Private srcy As Integer 'coordinata y del punto sorgente corrispondente a 0 (spostamento verticale)
    Private scaledHeight As Integer 'altezza del bmp sorgente dopo lo zoom
    Private scaledWidth As Integer 'larghezza del bmp sorgente dopo lo zoom
    Private searchBox_ As Integer = 32 '(dimensione quadrato selezione colore) in pixel
    Private TargetBackground_ As Double = 0.25 'valore medio del nero per lo streching dell'istogramma dinamicamente
    Private view_ As ImageData.View = Nothing 'vista quadrata dell'immagine sorgente
    ''' <summary>
    ''' Rewritten by the scrollbar handlers and MoveImage; Refresh uses it to place the scrollbars
    ''' after zoom or layout changes.
    ''' </summary>
    Private viewPoint As Point 'punto sorgente visualizzato al centro del canvas (coordinate immagine orig)
    Private viewRect As Rectangle 'rettangolo coordinate schermo immagine originale
    Private WithEvents vscb As VScrollBar 'scrollbar verticale
    ''' <summary>
    ''' Holds the requested zoom until an image exists, then the resolved factor; 0 asks for fit, -1
    ''' asks for filling the client area.
    ''' </summary>
    Private zoom_ As Double = 0 'zoom con effetto relativo (0=zoom con effetto assoluto)
    ''' <summary>
    ''' The factor used by all layout, painting and coordinate conversion.
    ''' </summary>
    Private zoomF As Double = 1 'fattore di zoom impostato (dopo il ridimensionamento della galleria)
#End Region

#Region "Load"
    ''' <summary>
    ''' The canvas and scrollbars are only created here; ViewBox_Load adds them to Controls.
    ''' </summary>
    Public Sub New()

        ' Chiamata richiesta da Progettazione componenti.
        InitializeComponent()

        ' Aggiungere il codice di inizializzazione dopo la chiamata InitializeComponent()
        canvas = New PanelDoubleBuffered
        canvas.BorderStyle = Windows.Forms.BorderStyle.None

        vscb = New VScrollBar
        hscb = New HScrollBar
        ' Refresh decides visibility once an image is loaded.
        hscb.Visible = False
        vscb.Visible = False

    End Sub

    Public Sub CreateFromFile(filename As String)
        filename_ = filename
        setView(New ImageData.Image(filename_))
        ' Set after setView, because setView's Clear still has to see the flag of the image being
        ' replaced.
        imageDisposalFlag = True
    End Sub

    Public Sub CreateFromArray(ImageArray As Int32(,))
        filename_ = String.Empty
        setView(New ImageData.Image(ImageArray))
        imageDisposalFlag = True
    End Sub

    ''' <summary>
    ''' The image stays the caller's: imageDisposalFlag is cleared, so Clear leaves it alone.
    ''' </summary>
    Public Sub CreateFromImage(image As ImageData.Image)
        filename_ = image.Filename
        setView(image)
        imageDisposalFlag = False
    End Sub

    ''' <summary>
    ''' Leaves filename_ and imageDisposalFlag as they were after the previous load.
    ''' </summary>
    Public Sub CreateFromStream(stream As Stream)
        setView(New ImageData.Image(stream))
    End Sub

    ''' <summary>
    ''' Invalid images are ignored and leave the current view in place. The parent form handler is
    ''' attached once, on the first valid load, so the control must already be on a form by then.
    ''' </summary>
    Private Sub setView(img As ImageData.Image)
        If img.valid Then
            If prntForm Is Nothing Then
                prntForm = FindForm()
                AddHandler prntForm.SizeChanged, AddressOf parentForm_SizeChanged
            End If
            creating = True
            ' The old view and, if owned, its image are released only when a different image comes
            ' in.
            If view_ IsNot Nothing AndAlso view_.Image IsNot img Then Clear()
            view_ = New ImageData.View()
            view_.Image = img
            imageP = New Point(CInt(img.Width / 2.0), CInt(img.Height / 2.0))
            view_.Create(1)
            viewRect = New Rectangle(New Point(), view_.Size)
            viewPoint = New Point(CInt(img.Width / 2.0), CInt(img.Height / 2.0))
            ' Uses the stored clipping and background values, so parameters from an earlier
            ' Render(stf) carry over to new images.
            view_.Render(New ImageData.ScreenTransferFunction(view_.Image, ShadowsClipping_, TargetBackground_))
            ' Reapplies the pending zoom. After a fit, zoom_ holds the computed factor rather than
            ' 0, so the next image reuses that number unless Reset puts zoom_ back to 0.
            Zoom = zoom_
            clickZone = New Rectangle(CInt(SearchBox / 2.0), CInt(SearchBox / 2.0), view_.Width - SearchBox, View.Height - SearchBox)
            creating = False
        End If
    End Sub
#End Region

#Region "proprieta"
    Public Property Zoom As Double
        Get
            Return zoomF
        End Get
        Set(value As Double)
            ' Old factor, compared at the end to decide whether Zoomed fires.
            Dim whenDifferentZoom As Double = Zoom

            ' No image yet: the value is only remembered, and setView applies it later.
            If view_ Is Nothing Then
                zoom_ = value
                Exit Property
            End If
            ' With AutoResizeForm, the control docks to fill its form and the form is resized so
            ' the client area matches the scaled image, but never below the form's MinimumSize.
            If value = 0 Then
                'fit in screen => utilizzo solo il 75% della workarea dello schermo
                If AutoResizeForm Then
                    Dock = DockStyle.Fill
                    zoom_ = optimalZoom(WorkingareaUtilization, view_.Size)
                    ' esegue l'adattamento della Size del form
                    Dim imgsize As Size = New Size(CInt(view_.Width * zoom_), CInt(view_.Height * zoom_))
                    Dim frm As Form = FindForm()
                    ' Size differences between the scaled image and the current client area, added
                    ' to the form's outer size.
                    Dim deltaW As Integer = imgsize.Width - ClientRectangle.Width
                    Dim deltaH As Integer = imgsize.Height - ClientRectangle.Height
                    frm.Size = New Size(Math.Max(frm.Width + deltaW, frm.MinimumSize.Width), _
                                        Math.Max(frm.Height + deltaH, frm.MinimumSize.Height))
                Else
                    ' Fits the image into the client area but never enlarges it past 100%.
                    zoom_ = Math.Min(fittingZoom(view_.Size), 1)
                End If

            ElseIf value = -1 Then
                ' Fills the client area and may enlarge: a 400x400 image in an 800x600 client
                ' gives min(2, 1.5) = 1.5.
                Dim zx As Double = ClientRectangle.Width / view_.Width
                Dim zy As Double = ClientRectangle.Height / view_.Height
                zoom_ = Math.Min(zx, zy)
            Else
                ' Used as is; MaxZoom and MinZoom are checked only by the mouse wheel handler.
                zoom_ = value
            End If

            zoomF = zoom_
            ' Calls this class's private Refresh, which shadows Control.Refresh.
            Refresh()
            'se modificato lancia evento Zoomed
            If whenDifferentZoom <> Zoom Then RaiseEvent Zoomed(Me, Zoom)
        End Set
    End Property

    ''' <summary>
    ''' Largest factor at which both sides fit: a 2000x1000 image in an 800x600 client gives
    ''' min(0.4, 0.6) = 0.4.
    ''' </summary>
    Private Function fittingZoom(imageSize As Size) As Double
        Return Math.Min(ClientRectangle.Width / imageSize.Width, _
                        ClientRectangle.Height / imageSize.Height)
    End Function

    ''' <summary>
    ''' Steps the factor through 1, 1/2, 1/3, and so on until the scaled image fits in the chosen
    ''' fraction of the working area. For a 3000x2000 image and a 1440x780 limit, 1 fails, 1/2
    ''' (1500x1000) fails, and 1/3 (1000x667) is returned. The local zoomF hides the field.
    ''' </summary>
    Private Function optimalZoom(WorkAreaUtilization As Double, imageSize As Size) As Double
        Dim zoomF As Double = 1.0
        If WorkAreaUtilization = 0 Then WorkAreaUtilization = WorkingareaUtilization
        Dim MaxImageWidth As Integer = CInt(SystemInformation.WorkingArea.Width * WorkAreaUtilization)
        Dim MaxImageHeight As Integer = CInt(SystemInformation.WorkingArea.Height * WorkAreaUtilization)
        Do
            Dim showWidth As Integer = CInt(imageSize.Width * zoomF)
            Dim showHeight As Integer = CInt(imageSize.Height * zoomF)
            If showWidth <= MaxImageWidth And showHeight <= MaxImageHeight Then Exit Do
            Dim denF As Integer = CInt(Math.Floor(1 / zoomF))
            denF += 1
            zoomF = 1 / denF
        Loop
        Return zoomF
    End Function

    ''' <summary>
    ''' Keeps the canvas menu in step, since right clicks land on the canvas rather than on this
    ''' control.
    ''' </summary>
    Private Sub ViewBox_ContextMenuStripChanged(sender As Object, e As EventArgs) Handles Me.ContextMenuStripChanged
        If canvas IsNot Nothing Then
            canvas.ContextMenuStrip = ContextMenuStrip
        End If
    End Sub
#End Region

#Region "Disegno"
    ''' <summary>
    ''' Redraw of the control is suspended for the whole layout. The refreshing flag stops the
    ''' scrollbar ValueChanged handlers and SizeChanged from reacting while values are set here.
    ''' </summary>
    Private Sub Refresh()
        If view_ Is Nothing Then Exit Sub
        DrawingControl.SuspendDrawing(Me)
        refreshing = True
        'facendo lo zoom della view modifico l'area da visualizzare nel controllo
        'create scrollbars
        scaledHeight = CInt(view_.Height * zoomF)
        ' Each bar is tested against the full client size, before the other bar's thickness is
        ' taken off.
        vscb.Visible = Int(scaledHeight) > ClientRectangle.Height
        scaledWidth = CInt(view_.Width * zoomF)
        hscb.Visible = Int(scaledWidth) > ClientRectangle.Width

        ' Both bars shown: the canvas takes the remaining area at the origin.
        If vscb.Visible And hscb.Visible Then
            hscb.Cursor = Cursors.Default
            hscb.Location = New Point(0, ClientRectangle.Bottom - hscb.Height)
            hscb.Size = New Size(ClientRectangle.Width - vscb.Width, hscb.Height)

            vscb.Cursor = Cursors.Default
            vscb.Location = New Point(ClientRectangle.Right - vscb.Width, 0)
            vscb.Size = New Size(vscb.Width, ClientRectangle.Height - hscb.Height)

            canvas.Size = New Size(ClientRectangle.Width - vscb.Width, ClientRectangle.Height - hscb.Height)
            canvas.Location = New Point()

            srcx = 0
            srcy = 0

        ElseIf vscb.Visible Then
            vscb.Cursor = Cursors.Default
            vscb.Location = New Point(ClientRectangle.Right - vscb.Width, 0)
            vscb.Size = New Size(vscb.Width, ClientRectangle.Height)

            canvas.Size = New Size(scaledWidth, ClientRectangle.Height)
            canvas.Location = New Point(CInt((ClientRectangle.Width - vscb.Width - canvas.Width) / 2.0), 0)
            srcx = 0

        ElseIf hscb.Visible Then
            hscb.Cursor = Cursors.Default
            hscb.Location = New Point(0, ClientRectangle.Bottom - hscb.Height)
            hscb.Size = New Size(ClientRectangle.Width, hscb.Height)

            canvas.Size = New Size(ClientRectangle.Width, scaledHeight)
            canvas.Location = New Point(0, CInt((ClientRectangle.Height - hscb.Height - canvas.Height) / 2.0))
            srcy = 0

        Else
            ' No bars: the canvas is centred, and viewPoint goes back to the image centre so a
            ' later zoom-in starts from the middle.
            canvas.Location = New Point(CInt((ClientRectangle.Width - scaledWidth) / 2.0), _
                                        CInt((ClientRectangle.Height - scaledHeight) / 2.0))
            canvas.Size = New Size(scaledWidth, scaledHeight)
            viewPoint = New Point(CInt(view_.Width / 2.0), CInt(view_.Height / 2.0))
            srcx = 0
            srcy = 0
        End If

        ' Source rectangle size in bitmap pixels, clipped to the bitmap; a 780x580 canvas at zoom
        ' 2 gives 390x290.
        srch = CInt(canvas.Height / zoomF)
        srcw = CInt(canvas.Width / zoomF)
        If srch > view_.Bitmap.Height Then srch = view_.Bitmap.Height
        If srcw > view_.Bitmap.Width Then srcw = view_.Bitmap.Width

        If vscb.Visible Then
            ' configure the vertical Scroll bar
            vscb.LargeChange = CInt(canvas.Height / 2.0)
            vscb.SmallChange = CInt(canvas.Height / 100.0)
            vscb.Maximum = CInt(scaledHeight - canvas.Height / 2.0)
            vscb.Minimum = 0
            ' Puts viewPoint at the canvas centre: viewPoint.Y 500 at zoom 2 with a 580 canvas
            ' gives 1000 - 290 = 710, clamped into range, and srcy then becomes 355.
            Dim vscbPos As Integer = CInt(CInt(viewPoint.Y * zoomF) - canvas.Height / 2.0)
            If vscbPos < 0 Then
                vscbPos = 0
            ElseIf vscbPos > vscb.Maximum Then
                vscbPos = vscb.Maximum
            End If
            vscb.Value = vscbPos
            srcy = CInt(vscbPos / zoomF)
        End If

        If hscb.Visible Then
            hscb.LargeChange = CInt(canvas.Width / 2.0)
            hscb.SmallChange = CInt(canvas.Width / 100.0)
            hscb.Maximum = CInt(scaledWidth - canvas.Width / 2.0)
            hscb.Minimum = 0
            Dim hscbPos As Integer = CInt(CInt(viewPoint.X * zoomF) - canvas.Width / 2.0)
            If hscbPos < 0 Then
                hscbPos = 0
            ElseIf hscbPos > hscb.Maximum Then
                hscbPos = hscb.Maximum
            End If
            hscb.Value = hscbPos
            srcx = CInt(hscbPos / zoomF)
        End If

        refreshing = False
        If canvas IsNot Nothing Then canvas.Refresh()

        ' Turns redraw back on and calls Control.Refresh on the whole control, because the
        ' parameter is typed as Control.
        DrawingControl.ResumeDrawing(Me)
    End Sub

    ''' <summary>
    ''' Disposes the view but not the image, and puts the zoom back to fit mode for the next load;
    ''' zoomF is left as it was.
    ''' </summary>
    Public Sub Reset()
        If view_ IsNot Nothing Then view_.Dispose() : view_ = Nothing
        zoom_ = 0
    End Sub

    Private Sub ViewBox_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed
        If prntForm IsNot Nothing Then RemoveHandler prntForm.SizeChanged, AddressOf parentForm_SizeChanged
    End Sub

    ''' <summary>
    ''' The cursor assignment passes the default cross cursor on to the canvas through the Cursor
    ''' override.
    ''' </summary>
    Private Sub ViewBox_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Controls.Add(canvas)
        canvas.ContextMenuStrip = ContextMenuStrip
        Cursor = cursor_
        Controls.Add(hscb)
        Controls.Add(vscb)
    End Sub
#End Region

    ''' <summary>
    ''' Each canvas handler ignores input until an image is loaded.
    ''' </summary>
    Private Sub canvas_DoubleClick(sender As Object, e As EventArgs) Handles canvas.DoubleClick
        If View Is Nothing Then Exit Sub
        RaiseEvent DoubleClick(Me, e)
    End Sub

    Private Sub canvas_GiveFeedback(sender As Object, e As GiveFeedbackEventArgs) Handles canvas.GiveFeedback
        If View Is Nothing Then Exit Sub
        RaiseEvent GiveFeedback(Me, e)
    End Sub

    Private Sub canvas_MouseDown(sender As Object, e As MouseEventArgs) Handles canvas.MouseDown
        If View Is Nothing Then Exit Sub
        ' Focus lets the canvas receive mouse wheel messages.
        canvas.Focus()
        Dim p As Point = ViewToImage(e.Location)
        If e.Button = Windows.Forms.MouseButtons.Left Then _
            RaiseEvent MouseDown(Me, New MouseEventArgs(Windows.Forms.MouseButtons.Left, e.Clicks, p.X, p.Y, e.Delta))
    End Sub

    Private Sub canvas_MouseEnter(sender As Object, e As EventArgs) Handles canvas.MouseEnter
        If View Is Nothing Then Exit Sub
        ' Enter and leave pass the canvas as sender, whereas the other re-raised events pass this
        ' control.
        RaiseEvent MouseEnter(sender, e)
    End Sub

    Private Sub canvas_MouseLeave(sender As Object, e As EventArgs) Handles canvas.MouseLeave
        If View Is Nothing Then Exit Sub
        RaiseEvent MouseLeave(sender, e)
    End Sub

    Private Sub canvas_MouseMove(sender As Object, e As MouseEventArgs) Handles canvas.MouseMove
        If View Is Nothing Then Exit Sub

        Dim p As Point = ViewToImage(e.Location)
        RaiseEvent MouseMove(Me, New MouseEventArgs(e.Button, e.Clicks, p.X, p.Y, e.Delta))
    End Sub

    Private Sub canvas_MouseUp(sender As Object, e As MouseEventArgs) Handles canvas.MouseUp
        If View Is Nothing Then Exit Sub
        Dim p As Point = ViewToImage(e.Location)
        RaiseEvent MouseUp(Me, New MouseEventArgs(e.Button, e.Clicks, p.X, p.Y, e.Delta))
    End Sub

    ''' <summary>
    ''' Wheel toward the user (negative Delta) zooms in, away zooms out, along the ladder ..., 1/3,
    ''' 1/2, 1, 2, 3, .... From 1, zooming in gives num 2 and den 0, so the new zoom is 2. From 0.5,
    ''' num 0 and den 2: zooming in makes den 1, giving 1, and zooming out makes den 3, giving 1/3.
    ''' The limits are tested on the current zoom before stepping.
    ''' </summary>
    Private Sub canvas_MouseWheel(sender As Object, e As MouseEventArgs) Handles canvas.MouseWheel
        If View Is Nothing Then Exit Sub

        Dim num As Integer = Math.Floor(zoomF)
        Dim den As Integer = Math.Floor(1 / zoomF)
        If e.Delta < 0 Then
            If zoomF >= MaxZoom Then Exit Sub
            If den = 0 Or num > 0 Then
                num += 1
            End If
            den -= 1
            ' Guards against going from den 1 to den 0 with num still 0, which would give a zero
            ' or infinite factor.
            If den = 0 And num = 0 Then num = 1
        Else
            If zoomF <= MinZoom Then Exit Sub
            num -= 1
            den += 1
        End If
        Dim newZoom As Double
        If num > 0.0 Then
            newZoom = num
        Else
            newZoom = 1 / den
        End If

        Zoom = newZoom
    End Sub

    Private Sub canvas_Paint(sender As Object, e As PaintEventArgs) Handles canvas.Paint
        If View Is Nothing Then Exit Sub
        ' Both are zero until the first Refresh has computed the source rectangle.
        If srcw = 0 Or srch = 0 Then Exit Sub
        Dim g As Graphics = e.Graphics
        If view_ Is Nothing = False Then
            Dim errore As Boolean = False
            Try
                ' Scales the visible source rectangle of the rendered bitmap onto the whole
                ' canvas.
                g.DrawImage(view_.Bitmap, _
                            New Rectangle(New Point(), canvas.Size), _
                            New Rectangle(New Point(srcx, srcy), New Size(srcw, srch)), GraphicsUnit.Pixel)
            Catch ex As Exception
                errore = True
                ' A drawing failure is shown in a modal box, and the cross and the Paint event are
                ' skipped for that paint.
                MsgBox(ex.Message, CType(MsgBoxStyle.Critical + MsgBoxStyle.OkOnly + MsgBoxStyle.SystemModal, MsgBoxStyle))
            End Try
            If errore Then Exit Sub
            If cross_ Then
                Using p As New Pen(CrossColor)
                    ' Image centre mapped to canvas pixels: a 1000-wide view with srcx 200 at zoom
                    ' 2 puts the vertical line at x 600.
                    Dim ip As Point = New Point(CInt((view_.Width / 2.0 - srcx) * zoom_), CInt((view_.Height / 2.0 - srcy) * zoom_))
                    g.DrawLine(p, 0, ip.Y, scaledWidth, ip.Y)
                    g.DrawLine(p, ip.X, 0, ip.X, scaledHeight)
                End Using
            End If
        End If

        ' Handlers draw on the canvas Graphics in canvas coordinates and can place image points
        ' with ImageToView.
        RaiseEvent Paint(Me, e)
        'Rilascia le risorse disponibili
        g = Nothing

    End Sub

    ''' <summary>
    ''' The user scrolled: the left edge moves, and viewPoint is recomputed as the new centre so a
    ''' later Refresh keeps this region.
    ''' </summary>
    Private Sub hscb_ValueChanged(sender As Object, e As System.EventArgs) Handles hscb.ValueChanged
        If refreshing Then Exit Sub
        srcx = CInt(hscb.Value / zoomF)
        viewPoint = New Point(CInt((hscb.Value + canvas.Width / 2.0) / zoomF), viewPoint.Y)
        canvas.Refresh()
    End Sub

    Private Sub vscb_ValueChanged(sender As Object, e As System.EventArgs) Handles vscb.ValueChanged
        If refreshing Then Exit Sub
        srcy = CInt(vscb.Value / zoomF)
        ' A value of 710 with a 580 canvas at zoom 2 gives srcy 355 and viewPoint.Y (710 + 290) /
        ' 2 = 500, the inverse of Refresh's computation.
        viewPoint = New Point(viewPoint.X, CInt((vscb.Value + canvas.Height / 2.0) / zoomF))
        canvas.Refresh()
    End Sub

    Private Sub ViewBox_SizeChanged(sender As System.Object, e As System.EventArgs) Handles Me.SizeChanged
        If creating Or refreshing Then Exit Sub
        Refresh()
    End Sub

#Region "Trasformazioni coordinate"
    ''' <summary>
    ''' Changing the flip runs a full Refresh; Inverted below only repaints, since the layout does
    ''' not change.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Property Geometry As ImageFlip
        Get
            If view_ Is Nothing Then Return ImageFlip.None
            Return view_.Flip
        End Get
        Set(value As ImageFlip)
            If view_ Is Nothing Then Exit Property
            view_.Flip = value
            Refresh()
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Property Inverted As Boolean
        Get
            If view_ Is Nothing Then Return False
            Return view_.Invert
        End Get
        Set(value As Boolean)
            If view_ Is Nothing Then Exit Property
            view_.Invert = value
            canvas.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Uses the view's own mapping, without this control's zoom and scroll offset.
    ''' </summary>
    Public Function GetViewPoint(p As Point) As Point
        Return view_.ImageToView(p)
    End Function
#End Region

#Region "Cross"
    Public Property Cross As Boolean
        Get
            Return cross_
        End Get
        Set(value As Boolean)
            cross_ = value
            canvas.Refresh()
        End Set
    End Property

    Private _CrossColor As Color = Color.White
    Public Property CrossColor As Color
        Get
            Return _CrossColor
        End Get
        Set(value As Color)
            ' Takes effect on the next paint; no repaint is requested here.
            _CrossColor = value
        End Set
    End Property
#End Region

    Private _STF_SHADOWS_CLIP As Double = -1.25
    Public Property STF_SHADOWS_CLIP As Double
        Get
            Return _STF_SHADOWS_CLIP
        End Get
        Set(value As Double)
            _STF_SHADOWS_CLIP = value
        End Set
    End Property
    Private _STF_TARGET_BKG As Double = 0.25
    Public Property STF_TARGET_BKG As Double
        Get
            Return _STF_TARGET_BKG
        End Get
        Set(value As Double)
            _STF_TARGET_BKG = value
        End Set
    End Property

#Region "Trasformazione coordinate"
    'coordinate immagine => coordinate view
    Public Function ImageToView(p As Point) As Point
        ' Mirrors the point inside the view size first, then subtracts the scroll offset and
        ' scales. With a Horizontal flip, width 1000, x 100, srcx 700 and zoom 2: 100 becomes 899,
        ' and then (899 - 700) * 2 = 398.
        If Image Is Nothing Then Return New Point()

        Dim x As Integer = p.X
        Dim y As Integer = p.Y
        If Geometry = ImageFlip.Horizontal Then
            x = view_.Width - x - 1
        ElseIf Geometry = ImageFlip.Rotate Then
            x = view_.Width - x - 1
            y = view_.Height - y - 1
        ElseIf Geometry = ImageFlip.Vertical Then
            y = view_.Height - y - 1
        End If

        Return New Point(CInt((x - srcx) * zoomF), CInt((y - srcy) * zoomF))

    End Function

    Public Function ImageToView(p As PointF) As PointF
        If Image Is Nothing Then Return New PointF()

        Dim x As Single = p.X
        Dim y As Single = p.Y
        If Geometry = ImageFlip.Horizontal Then
            x = view_.Width - x - 1
        ElseIf Geometry = ImageFlip.Rotate Then
            x = view_.Width - x - 1
            y = view_.Height - y - 1
        ElseIf Geometry = ImageFlip.Vertical Then
            y = view_.Height - y - 1
        End If

        Return New PointF(CSng((x - srcx) * zoomF), CSng((y - srcy) * zoomF))

    End Function


    ''' <summary>
    ''' Converts each point separately; an empty array gives an empty array.
    ''' </summary>
    Public Function ImageToView(p() As PointF) As PointF()
        Dim out() As PointF = Array.CreateInstance(GetType(PointF), p.Length)
        For i As Integer = 0 To p.Length - 1
            out(i) = ImageToView(p(i))
        Next
        Return out
    End Function

    ''' <summary>
    ''' Picks the corner that ends up top-left after the flip (Right and/or Bottom) and maps it with
    ''' the point overload; the size is only scaled.
    ''' </summary>
    Public Function ImageToView(r As Rectangle) As Rectangle
        If Image Is Nothing Then Return New Rectangle()

        Dim x As Integer = r.X
        Dim y As Integer = r.Y
        Dim width As Integer = r.Width
        Dim height As Integer = r.Height
        If Geometry = ImageFlip.Horizontal Then
            x = r.Right
            y = r.Y
        ElseIf Geometry = ImageFlip.Rotate Then
            x = r.Right
            y = r.Bottom
        ElseIf Geometry = ImageFlip.Vertical Then
            x = r.X
            y = r.Bottom
        Else
            x = r.X
            y = r.Y
        End If

        Return New Rectangle(ImageToView(New Point(x, y)), _
                             New Size(CInt(width * zoomF), CInt(height * zoomF)))

    End Function


    Public Function ImageToView(r As RectangleF) As RectangleF
        If Image Is Nothing Then Return New RectangleF()

        Dim x As Single = r.X
        Dim y As Single = r.Y
        Dim width As Single = r.Width
        Dim height As Single = r.Height
        If Geometry = ImageFlip.Horizontal Then
            x = r.Right
            y = r.Y
        ElseIf Geometry = ImageFlip.Rotate Then
            x = r.Right
            y = r.Bottom
        ElseIf Geometry = ImageFlip.Vertical Then
            x = r.X
            y = r.Bottom
        Else
            x = r.X
            y = r.Y
        End If

        ' The corner goes through the integer Point overload, so its fractional part is rounded
        ' off.
        Return New RectangleF(ImageToView(New Point(CInt(x), CInt(y))), _
                              New Size(CInt(width * zoomF), CInt(height * zoomF)))

    End Function
    'coordinate schermo => coordinate Image

    Public Function ViewToImage(p As Point) As Point
        ' The inverse of ImageToView: offset and scale first, then the mirror. Canvas x 398 with
        ' srcx 700, zoom 2 and a Horizontal flip gives 899 and then 100.
        If Image Is Nothing Then Return p

        Dim x As Integer = CInt(srcx + p.X / zoomF)
        Dim y As Integer = CInt(srcy + p.Y / zoomF)
        If Geometry = ImageFlip.Horizontal Then
            x = view_.Width - x - 1
        ElseIf Geometry = ImageFlip.Rotate Then
            x = view_.Width - x - 1
            y = view_.Height - y - 1
        ElseIf Geometry = ImageFlip.Vertical Then
            y = view_.Height - y - 1
        End If

        Return New Point(x, y)

    End Function

    ''' <summary>
    ''' Without an image, the point comes back unchanged, still in canvas units.
    ''' </summary>
    Public Function ViewToImage(p As PointF) As PointF
        If Image Is Nothing Then Return p

        Dim x As Single = CSng(srcx + p.X / zoomF)
        Dim y As Single = CSng(srcy + p.Y / zoomF)
        If Geometry = ImageFlip.Horizontal Then
            x = view_.Width - x - 1
        ElseIf Geometry = ImageFlip.Rotate Then
            x = view_.Width - x - 1
            y = view_.Height - y - 1
        ElseIf Geometry = ImageFlip.Vertical Then
            y = view_.Height - y - 1
        End If

        Return New PointF(x, y)

    End Function

    Public Function ViewToImage(p() As PointF) As PointF()
        Dim out() As PointF = Array.CreateInstance(GetType(PointF), p.Length)
        For i As Integer = 0 To p.Length - 1
            out(i) = ViewToImage(p(i))
        Next
        Return out
    End Function

    Public Function ViewToImage(rect As Rectangle) As Rectangle
        ' Both corners go through the flip mapping and the one nearer the image origin is the
        ' location; the size is just divided by the zoom.
        Dim p As Point = ViewToImage(rect.Location)
        Dim q As Point = ViewToImage(New Point(rect.Right - 1, rect.Bottom - 1))
        Return New Rectangle(New Point(Math.Min(p.X, q.X), Math.Min(p.Y, q.Y)), _
                             New Size(CInt(rect.Width / zoomF), _
                                      CInt(rect.Height / zoomF)))
    End Function


    ''' <summary>
    ''' Unlike the Rectangle overload, this one maps Right and Bottom themselves, without
    ''' subtracting 1.
    ''' </summary>
    Public Function ViewToImage(rect As RectangleF) As RectangleF
        Dim p As PointF = ViewToImage(rect.Location)
        Dim q As PointF = ViewToImage(New PointF(rect.Right, rect.Bottom))
        Return New RectangleF(New PointF(Math.Min(p.X, q.X), Math.Min(p.Y, q.Y)), _
                             New Size(CInt(rect.Width / zoomF), _
                                      CInt(rect.Height / zoomF)))
    End Function

#End Region

    ''' <summary>
    ''' Re-renders with the current clipping and background values but does not repaint the canvas.
    ''' </summary>
    Public Sub Render()
        If Image Is Nothing Then Exit Sub
        Dim stf As New ImageData.ScreenTransferFunction(Image, ShadowsClipping, TargetBackground)
        view_.Render(stf)
    End Sub

    Public Sub Render(stf As ImageData.ScreenTransferFunction)
        ' The parameters are kept even when no view exists, so the next setView renders with them.
        ShadowsClipping_ = stf.ShadowsClipping
        TargetBackground_ = stf.TargetBackground
        If view_ Is Nothing Then Exit Sub
        view_.Render(stf)
        canvas.Refresh()
    End Sub

    ''' <summary>
    ''' Uses the transfer function's parameterless defaults, not this control's stored values.
    ''' </summary>
    Public Function GetSTF() As ImageData.ScreenTransferFunction
        If view_ Is Nothing Then Return Nothing
        Return New ImageData.ScreenTransferFunction(view_.Image)
    End Function

    Public Function GetSTF(ShadowsClipping As Double, TargetBackground As Double) As ImageData.ScreenTransferFunction
        If view_ Is Nothing OrElse Image Is Nothing Then Return Nothing
        Return New ImageData.ScreenTransferFunction(view_.Image, ShadowsClipping, TargetBackground)
    End Function

    Public Property AutoResizeForm As Boolean

    Public ReadOnly Property View As ImageData.View
        Get
            Return view_
        End Get
    End Property

    Public ReadOnly Property Image As ImageData.Image
        Get
            If view_ Is Nothing Then Return Nothing
            Return view_.Image
        End Get
    End Property

    Public Property SearchBox As Integer
        Get
            Return searchBox_
        End Get
        Set(value As Integer)
            searchBox_ = value
        End Set
    End Property

    ''' <summary>
    ''' Needs a loaded view.
    ''' </summary>
    Public Function GetBitmap() As Bitmap
        Return view_.Bitmap
    End Function

    'ritorna il valore delle componente R,G,B (Color) o G(Mono) al punto corrispondente
    Public Function GetPixel(location As Point) As Single()
        If Image Is Nothing Then Return Nothing

        If view_.Image.IsColor Then
            Dim c As Color = view_.Image.GetPixelColor(location.X, location.Y)
            Return New Single() {c.R, c.G, c.B}
        Else
            Dim v As Single = view_.Image.GetPixel(location.X, location.Y)
            Return New Single() {v}
        End If
    End Function

    Public Property ShadowsClipping As Double
        Get
            Return ShadowsClipping_
        End Get
        Set(value As Double)
            ShadowsClipping_ = value
        End Set
    End Property

    ''' <summary>
    ''' Wheel zooming stops at these bounds; assigning Zoom directly bypasses them.
    ''' </summary>
    Public Property MaxZoom As Double = 8
    Public Property MinZoom As Double = 0.05
    Public Property TargetBackground As Double
        Get
            Return TargetBackground_
        End Get
        Set(value As Double)
            TargetBackground_ = value
        End Set
    End Property

    Private cursor_ As Cursor = Cursors.Cross
    ''' <summary>
    ''' Stores the cursor and forwards it to the canvas, which is what the pointer is actually over.
    ''' </summary>
    Public Overrides Property Cursor As Cursor
        Get
            Return cursor_
        End Get
        Set(value As Cursor)
            cursor_ = value
            canvas.Cursor = cursor_
        End Set
    End Property

    ''' <summary>
    ''' The view is always disposed, but the image only when this control created it. zoom_ is kept,
    ''' so the next image reuses the last factor.
    ''' </summary>
    Public Sub Clear()
        If view_ IsNot Nothing Then
            If view_.Image Is Nothing = False And imageDisposalFlag Then
                view_.Image.Dispose()
                view_.Image = Nothing
            End If
            view_.Dispose()
            view_ = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Double buffering with all painting in WM_PAINT avoids flicker when the bitmap is redrawn on
    ''' every scroll.
    ''' </summary>
    Private Class PanelDoubleBuffered
        Inherits Panel
        Public Sub New()
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.SupportsTransparentBackColor _
                Or ControlStyles.AllPaintingInWmPaint, True)
            UpdateStyles()
        End Sub
    End Class

    Private Class DrawingControl
        Inherits Object

        <Runtime.InteropServices.DllImport("user32.dll")> _
        Public Shared Function SendMessage(hWnd As IntPtr, wMsg As Integer, wParam As Boolean, lParam As Integer) As Integer
            ' Ignore the return value in this case
        End Function

        ''' <summary>
        ''' The standard Win32 WM_SETREDRAW message, which turns a window's redrawing off and on.
        ''' </summary>
        Private Const WM_SETREDRAW As Integer = 11

        Public Shared Sub SuspendDrawing(parent As Control)
            SendMessage(parent.Handle, WM_SETREDRAW, False, 0)
        End Sub

        Public Shared Sub ResumeDrawing(parent As Control)
            SendMessage(parent.Handle, WM_SETREDRAW, True, 0)
            parent.Refresh()
        End Sub

    End Class

    ''' <summary>
    ''' The form's size can change while this control's size does not (for example, when docked), so
    ''' the layout is redone here too.
    ''' </summary>
    Private Sub parentForm_SizeChanged(sender As Object, e As EventArgs)
        Refresh()
    End Sub

    Public ReadOnly Property Filename As String
        Get
            Return filename_
        End Get
    End Property

    ''' <summary>
    ''' dx and dy are in canvas pixels and are subtracted, so the image follows a drag. The new
    ''' values are clamped to each scrollbar's range. Setting Value fires the ValueChanged handlers,
    ''' which update srcx and srcy and repaint.
    ''' </summary>
    Public Sub MoveImage(dx As Integer, dy As Integer)
        Dim hscbValue As Integer = hscb.Value - dx
        If hscbValue < hscb.Minimum Then
            hscbValue = hscb.Minimum
        ElseIf hscbValue > hscb.Maximum Then
            hscbValue = hscb.Maximum
        End If
        Dim vscbValue As Integer = vscb.Value - dy
        If vscbValue < vscb.Minimum Then
            vscbValue = vscb.Minimum
        ElseIf vscbValue > vscb.Maximum Then
            vscbValue = vscb.Maximum
        End If
        viewPoint = New Point(CInt((hscbValue + canvas.Width / 2.0) / zoomF), CInt((vscbValue + canvas.Height / 2.0) / zoomF))
        canvas.Refresh()
        hscb.Value = hscbValue
        vscb.Value = vscbValue
    End Sub

End Class
