' A form that shows one colour channel of an image and lets the user inspect stars on it.
' setImageInfo must run first: it stores the channel's extracted stars, joined stars, the catalog
' and the WCS, then loads and renders the image. A left click with star info enabled finds the
' nearest extracted or catalog star. viewSelections then fills the shared Key/Value/Comment table
' and shows it in a FormStarInfo window. It also calls selectCatalogRecord and
' selectExtractedRecord by reflection on every other open form, so their selections follow this
' one. vbx_Paint draws overlays chosen by the radio buttons (plotFlags), along with the selection,
' coordinate and limiting-star markers.
Imports SExtractor.SExtractor
Imports ViewBox
Imports ImageData

Public Class FormImage
	''' <summary>
	''' Extracted stars of every channel, indexed by channel number; selectExtractedRecord searches
	''' the list of its own channel.
	''' </summary>
	Dim allStars As List(Of StarExtractor.star)()
	Dim channel As Integer
	''' <summary>
	''' Array copy of allStars(channel), made in setImageInfo; both nearest-star search and the
	''' all-stars overlay scan it.
	''' </summary>
	Dim channelExtractedStars As StarExtractor.star()
	''' <summary>
	''' RA and Dec in degrees of the last clicked star, starting at the WCS reference point; the
	''' next click measures its angular separation from here.
	''' </summary>
	Dim clickPos As Double()
	''' <summary>
	''' Tick count of the last selection; MouseMove pauses its live coordinate readout for one
	''' second after it.
	''' </summary>
	Dim clickTime As Long
	''' <summary>
	''' RA (hours, from CRVAL1 / 15) and Dec handed to FormCoords and updated by SetCoordView.
	''' </summary>
	Dim coords As Double()
	Dim coordsLoc As PointF
	Dim extractedStar As StarExtractor.star = Nothing 'the model object star, that was clicked on by mouse
	Dim img As Image
	''' <summary>
	''' Starts empty rather than Nothing so the For Each loops over it work even when setImageInfo
	''' received no joined stars.
	''' </summary>
	Dim joinedStars As Form1.fStar() = {}
	Dim limitingStars As StarExtractor.star()
	Dim catalog As PhotometricRGB
	Dim WCS As WCSTransform.WCS
	Dim filename As String
	Dim imageShadows As Double
	Dim imageTarget As Double
	Dim magOffset_ As Double
	Dim measureAngle As Boolean
	Dim starLoc As PointF
	Dim viewCoords As Boolean
	Dim flags As plotFlags
	''' <summary>
	''' Rows are cleared at each click and appended by add; setTable hands the whole table to
	''' FormStarInfo.
	''' </summary>
	Dim tab As New DataTable("Info")

	Private Sub FormImage_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
		' Stored as strings and read back with CDbl in setImageInfo, so the two sliders keep their
		' positions between sessions.
		SaveSetting(Form1.applId, "Settings", "TARGET_BKG", imageTarget.ToString)
		SaveSetting(Form1.applId, "Settings", "SHADOWS_CLIP", imageShadows.ToString)
	End Sub

	Private Sub FormImage_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
		' Ctrl+0 fits the window to the screen, Ctrl+1 shows 1:1, and Ctrl with the plus or minus
		' key steps the zoom the same way the size buttons do.
		If e.Control Then
			Select Case e.KeyValue
				Case 48 '"0"
					optimalView()
				Case 49 '"1"
					vbx.Zoom = 1
				Case 187 '"+"
					resizeView(1)
				Case 189 '"-"
					resizeView(-1)
			End Select
		End If
	End Sub

	Private Sub FormImage_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		tab.Columns.Add("Key")
		tab.Columns.Add("Value")
		tab.Columns.Add("Comment")
		vbx.Cursor = Cursors.Arrow
	End Sub

	''' <summary>
	''' Every array argument is indexed by channel, and limitingStars(channel) is read directly, so
	''' each array must hold an entry at that index. Stars and joined stars are copied into arrays.
	''' The catalog is cloned, so moving its record cursor here leaves the caller's copy alone.
	''' Overlay options whose data is missing are disabled.
	''' </summary>
	Public Sub setImageInfo(filenames As String(), channel As Integer, catalog As PhotometricRGB, allStars As List(Of StarExtractor.star)(), joinedStars_ As List(Of Form1.fStar), limitingStars As StarExtractor.star(), WCS_ As WCSTransform.WCS, magOffset As Double)
		Me.channel = channel
		Me.allStars = allStars
		Me.limitingStars = limitingStars
		cbLimit.Enabled = limitingStars(channel) IsNot Nothing
		magOffset_ = magOffset

		Dim stars = allStars(channel)
		filename = filenames(channel)

		If stars IsNot Nothing Then
			ReDim channelExtractedStars(stars.Count - 1)
			Call stars.CopyTo(channelExtractedStars)
			cbStarInfo.Enabled = True 'enable location lookup
		Else
			rbAllStars.Enabled = False
		End If

		If joinedStars_ IsNot Nothing Then
			ReDim Me.joinedStars(joinedStars_.Count - 1)
			Call joinedStars_.CopyTo(Me.joinedStars)
		Else
			rbCommon.Enabled = False
		End If

		' The catalog is kept only together with a WCS, and star info is disabled otherwise,
		' because the click lookup needs catalog X/Y positions.
		If catalog IsNot Nothing And WCS_ IsNot Nothing Then
			Me.catalog = catalog.clone
		Else
			rbCatalog.Enabled = False
			cbStarInfo.Enabled = False   ' star info looks each click up in the catalog
		End If

		WCS = WCS_
		If WCS IsNot Nothing Then
			measureAngle = WCS.valid
			clickPos = {WCS.CRVAL1, WCS.CRVAL2}
			' RA is divided by 15 to store it in hours for FormCoords, while clickPos keeps
			' degrees for AngularSeparation.
			coords = {WCS.CRVAL1 / 15, WCS.CRVAL2}
			btnStarPos.Enabled = True
		End If

		imageTarget = CDbl(GetSetting(Form1.applId, "Settings", "TARGET_BKG", ScreenTransferFunction.TARGET_BKG.ToString))
		imageShadows = CDbl(GetSetting(Form1.applId, "Settings", "SHADOWS_CLIP", ScreenTransferFunction.SHADOWS_CLIP.ToString))
		' Slider positions are the settings scaled to integers; for example a target of 0.25 gives
		' trkTarget 25, and a shadows clip of 2.8 gives trkShadows 28.
		trkShadows.Value = CInt(imageShadows * 10)
		trkTarget.Value = CInt(imageTarget * 100)

		' The image must be created and rendered before optimalView, which sizes the window from
		' vbx.Image.
		img = New Image(filename)
		img.SetStatistics(0, 0, False)
		vbx.CreateFromImage(img)
		vbx.Render(New ScreenTransferFunction(img, imageShadows, imageTarget))
		optimalView()
	End Sub

	Private Sub cbCross_CheckedChanged(sender As Object, e As EventArgs) Handles cbCross.CheckedChanged
		vbx.Refresh()
	End Sub

	Private Sub rbAllStars_CheckedChanged(sender As Object, e As EventArgs) Handles rbAllStars.CheckedChanged
		If rbAllStars.Checked Then
			flags = plotFlags.flagAllStars
			vbx.Refresh()
		End If
	End Sub

	Private Sub rbCommon_CheckedChanged(sender As Object, e As EventArgs) Handles rbCommon.CheckedChanged
		If rbCommon.Checked Then
			flags = plotFlags.flagCommon
			vbx.Refresh()
		End If
	End Sub

	Private Sub rbCatalog_CheckedChanged(sender As Object, e As EventArgs) Handles rbCatalog.CheckedChanged
		If rbCatalog.Checked Then
			flags = plotFlags.flagCatalog
			vbx.Refresh()
		End If
	End Sub

	Private Sub rbSelected_CheckedChanged(sender As Object, e As EventArgs) Handles rbSelected.CheckedChanged
		If rbSelected.Checked Then
			flags = plotFlags.flagSelected
			vbx.Refresh()
		End If
	End Sub

	Private Sub rbOff_CheckedChanged(sender As Object, e As EventArgs) Handles rbOff.CheckedChanged
		If rbOff.Checked Then
			flags = plotFlags.none
			vbx.Refresh()
		End If
	End Sub

	Private Sub add(key As String, value As String, comment As String)
		Dim row As DataRow = tab.NewRow
		row("Key") = key
		row("Value") = value
		row("Comment") = comment
		tab.Rows.Add(row)
	End Sub

	''' <summary>
	''' Linear scan of all catalog records for the smallest squared distance to p. The starting
	''' bound of 49 means only records within 7 pixels can be chosen. If none qualifies, RecordIndex
	''' ends at -1 and clickDist comes back as 49. The row filter is cleared first so every record
	''' is counted by R.
	''' </summary>
	Private Sub findCatalogStar(p As Point, ByRef clickDist As Double)
		Dim index As Integer = -1
		Dim R As Integer = 0
		Dim Rmin As Double = 49

		catalog.RowFilter = ""
		catalog.RecordIndex = 0

		While Not catalog.EOT
			Dim dist As Double = (catalog.X - p.X) ^ 2 + (catalog.Y - p.Y) ^ 2
			If dist < Rmin Then
				Rmin = dist
				index = R
			End If
			R += 1
			catalog.moveToNext()
		End While
		clickDist = Rmin
		catalog.RecordIndex = index
	End Sub

	''' <summary>
	''' Nearest extracted star by squared pixel distance, with no distance limit. star is assigned
	''' only when a closer entry is found, so with an empty array it keeps its value on entry, index
	''' stays -1 and clickDist stays Double.MaxValue.
	''' </summary>
	Private Sub findSextractorStar(p As Point, ByRef star As StarExtractor.star, ByRef index As Integer, ByRef clickDist As Double)
		index = -1 'index of model object (can not be selected again for other channel)
		Dim R As Integer = 0 'temporary object index
		Dim Rmin As Double = Double.MaxValue 'default click distance to find closest object

		For Each s In channelExtractedStars
			Dim dist As Double = (s.X_IMAGE - p.X) ^ 2 + (s.Y_IMAGE - p.Y) ^ 2
			If dist < Rmin Then
				Rmin = dist
				star = s
				index = R
			End If
			R += 1
		Next

		clickDist = Rmin
	End Sub

	''' <summary>
	''' The smaller squared distance decides whether the catalog record or the image star drives the
	''' selection. A joined star found by catalog ID or by object identity (Is) replaces both single
	''' sources for the fluxes, magnitudes and coordinates. Each block then falls back to the
	''' extracted star, and after that to the current catalog record.
	''' </summary>
	Public Sub viewSelections(catStarDist As Double, catalog As PhotometricRGB, extractedStar As StarExtractor.star, imgStarDist As Double, allStarsIndex As Integer)
		Dim joinedStar As Form1.fStar = Nothing

		' selectCatalogRecord passes 0 here, so the catalog branch wins unless the found image
		' star sits at distance 0, where 0 < 0 is false.
		If catStarDist < imgStarDist Then 'if closest object is from catalog
			If catalog.RecordIndex > -1 Then 'check for matching image star
				If extractedStar IsNot Nothing Then
					Dim dist = Math.Sqrt((extractedStar.X_IMAGE - catalog.X) ^ 2 + (extractedStar.Y_IMAGE - catalog.Y) ^ 2)
					' An image star is kept only if the catalog position lies inside its flux
					' radius; for example a star with FLUX_RADIUS 3 that is 4 pixels from the
					' catalog point is discarded.
					If dist > extractedStar.FLUX_RADIUS Then
						extractedStar = Nothing
					End If
				End If

				For Each fs In joinedStars
					If fs.ID = catalog.ID Then
						joinedStar = fs
						If joinedStar.joined Then
							' For a joined match, this channel's star from the joined record
							' replaces the nearest image star.
							extractedStar = joinedStar.xStar(channel)
						End If
						Exit For
					End If
				Next

			End If
		ElseIf allStarsIndex > -1 Then
			For Each fs In joinedStars
				If fs.xStar(channel) Is extractedStar Then
					joinedStar = fs
					' Moves the catalog cursor to the joined star's record, so the ID sent to
					' other forms below matches it.
					catalog.findID(joinedStar.ID)
					Exit For
				End If
			Next
		End If

		If joinedStar IsNot Nothing AndAlso extractedStar IsNot Nothing Then
			add("Image", "", "all channels joined")
			starLoc = New PointF(extractedStar.X_IMAGE, extractedStar.Y_IMAGE)
			add("Image", "", "")
			add("X", extractedStar.X_IMAGE.ToString("0.0000"), "centroid-X, horizontal pixel coordinate")
			add("Y", extractedStar.Y_IMAGE.ToString("0.0000"), "centroid-Y, vertical pixel coordinate")
			add("Peak", extractedStar.XPEAK_IMAGE.ToString + ", " + extractedStar.YPEAK_IMAGE.ToString, "X, Y of pixel with the peak value of this star")
			add("Radius", Math.Abs(extractedStar.FLUX_RADIUS).ToString("0.0000"), "the radius, in which the flux is measured")
			add("FWHM", Math.Abs(extractedStar.FWHM_IMAGE).ToString("0.0000"), "fwhm measured in units of pixel")
		Else
			If extractedStar IsNot Nothing Then
				starLoc = New PointF(extractedStar.X_IMAGE, extractedStar.Y_IMAGE)
				add("Image", "", "")
				add("X", extractedStar.X_IMAGE.ToString("0.0000"), "centroid-X, horizontal pixel coordinate")
				add("Y", extractedStar.Y_IMAGE.ToString("0.0000"), "centroid-Y, vertical pixel coordinate")
				add("Peak", extractedStar.XPEAK_IMAGE.ToString + ", " + extractedStar.YPEAK_IMAGE.ToString, "X, Y of pixel with the peak value of this star")
				add("Radius", Math.Abs(extractedStar.FLUX_RADIUS).ToString("0.0000"), "the radius, in which the flux is measured")
				add("FWHM", Math.Abs(extractedStar.FWHM_IMAGE).ToString("0.0000"), "fwhm measured in units of pixel")
			ElseIf catalog.RecordIndex > -1 Then
				add("Catalog", catalog.catalogName, "")
				starLoc = New PointF(catalog.X, catalog.Y)
				add("X", catalog.X.ToString("0.0000"), "transformed location from catalog RAJ2000")
				add("Y", catalog.Y.ToString("0.0000"), "transformed location from catalog DEJ2000")
			End If
		End If

		'display fluxes
		If joinedStar IsNot Nothing Then
			add("Rflux", joinedStar.Rflux.ToString("0.0000"), "flux count of the R-channel")
			add("Gflux", joinedStar.Gflux.ToString("0.0000"), "flux count of the G-channel")
			add("Bflux", joinedStar.Bflux.ToString("0.0000"), "flux count of the B-channel")
			add("*Rflux", joinedStar.catRflux.ToString("E", System.Globalization.CultureInfo.InvariantCulture), "Rflux calculated from magnitude")
			add("*Gflux", joinedStar.catGflux.ToString("E", System.Globalization.CultureInfo.InvariantCulture), "Gflux calculated from magnitude")
			add("*Bflux", joinedStar.catBflux.ToString("E", System.Globalization.CultureInfo.InvariantCulture), "Bflux calculated from magnitude")
			add("RGB", joinedStar.joined.ToString, "all channels joined")
		Else
			If extractedStar IsNot Nothing Then
				add("Flux", extractedStar.FLUX_AUTO.ToString("0.0000"), "flux count of this channel")
				' Only this channel's catalog flux is shown next to the measured flux; channels 0,
				' 1 and 2 map to R, G and B.
				If catalog.recordValid Then 'add transformed magnitude of this channel
					Select Case channel
						Case 0
							add("*Rflux", catalog.Rflux.ToString("E", System.Globalization.CultureInfo.InvariantCulture), "Rflux calculated from magnitude")
						Case 1
							add("*Gflux", catalog.Gflux.ToString("E", System.Globalization.CultureInfo.InvariantCulture), "Gflux calculated from magnitude")
						Case 2
							add("*Bflux", catalog.Bflux.ToString("E", System.Globalization.CultureInfo.InvariantCulture), "Bflux calculated from magnitude")
					End Select
				End If
			ElseIf catalog.RecordIndex > -1 Then 'display transformed magnitudes if related image star can not be found
				add("*Rflux", catalog.Rflux.ToString("E", System.Globalization.CultureInfo.InvariantCulture), "Rflux calculated from magnitude")
				add("*Gflux", catalog.Gflux.ToString("E", System.Globalization.CultureInfo.InvariantCulture), "Gflux calculated from magnitude")
				add("*Bflux", catalog.Bflux.ToString("E", System.Globalization.CultureInfo.InvariantCulture), "Bflux calculated from magnitude")
			End If
		End If

		'display transformed magnitudes
		If joinedStar IsNot Nothing Then
			add("Rmag", joinedStar.Rmag.ToString("0.0000"), "the transformed magnitude for the R-channel")
			add("Gmag", joinedStar.Gmag.ToString("0.0000"), "the transformed magnitude for the G-channel")
			add("Bmag", joinedStar.Bmag.ToString("0.0000"), "the transformed magnitude for the B-channel")
		Else
			If extractedStar IsNot Nothing Then
				' A MAG_AUTO of 99 or more is shown as undefined instead of being converted with
				' magOffset_.
				If extractedStar.MAG_AUTO < 99 Then
					add("Mag", extractedStar.mag(magOffset_).ToString("0.0000"), "estimated magnitude")
				Else
					add("Mag", "undef.", "estimated magnitude")
				End If
				If catalog.recordValid Then 'add transformed magnitude of this channel
					Select Case channel
						Case 0
							add("Rmag", catalog.Rmag.ToString("0.0000"), "the transformed magnitude for the R-channel")
						Case 1
							add("Gmag", catalog.Gmag.ToString("0.0000"), "the transformed magnitude for the G-channel")
						Case 2
							add("Bmag", catalog.Bmag.ToString("0.0000"), "the transformed magnitude for the B-channel")
					End Select
				End If
			ElseIf catalog.RecordIndex > -1 Then 'display transformed magnitudes if related image star can not be found
				add("Rmag", catalog.Rmag.ToString("0.0000"), "the transformed magnitude for the R-channel")
				add("Gmag", catalog.Gmag.ToString("0.0000"), "the transformed magnitude for the G-channel")
				add("Bmag", catalog.Bmag.ToString("0.0000"), "the transformed magnitude for the B-channel")
			End If
		End If

		If joinedStar IsNot Nothing Then
			add("RAJ2000", HoursToHMS(joinedStar.ra / 15, " ", " ", String.Empty, 3), "catalog RightAscension (J2000)")
			add("DEJ2000", DegreesToDMS(joinedStar.dec, " ", " ", String.Empty, 3), "catalog Declination (J2000)")

			add("RAJ2000 [deg]", joinedStar.ra.ToString, "catalog RightAscension (J2000) in decimal degrees")
			add("DEJ2000 [deg]", joinedStar.dec.ToString, "catalog Declination (J2000) in decimal degrees")
		Else
			If extractedStar IsNot Nothing Then
				add("RAJ2000", HoursToHMS(extractedStar.ALPHA_J2000 / 15, " ", " ", String.Empty, 3), "RightAscension (J2000)")
				add("DEJ2000", DegreesToDMS(extractedStar.DELTA_J2000, " ", " ", String.Empty, 3), "Declination (J2000)")

				add("RAJ2000 [deg]", extractedStar.ALPHA_J2000.ToString, "RightAscension (J2000) in decimal degrees")
				add("DEJ2000 [deg]", extractedStar.DELTA_J2000.ToString, "Declination (J2000) in decimal degrees")
			ElseIf catalog.RecordIndex > -1 Then
				add("RAJ2000", HoursToHMS(catalog.RAJ2000 / 15, " ", " ", String.Empty, 3), "catalog RightAscension (J2000)")
				add("DEJ2000", DegreesToDMS(catalog.DEJ2000, " ", " ", String.Empty, 3), "catalog Declination (J2000)")

				add("RAJ2000 [deg]", catalog.RAJ2000.ToString, "catalog RightAscension (J2000) in decimal degrees")
				add("DEJ2000 [deg]", catalog.DEJ2000.ToString, "catalog Declination (J2000) in decimal degrees")
			End If
		End If

		'select catalog in other open forms
		Dim forms As New List(Of Form)
		' OpenForms is copied first because the invoked methods can call viewSelections in other
		' forms. That may open a new FormStarInfo, which would change the collection while it is
		' being enumerated.
		For Each f As Form In Application.OpenForms
			forms.Add(f)
		Next

		For Each f In forms
			If f IsNot Me Then
				' Reflection lets any open form that has a public selectCatalogRecord method take
				' part. The receiver skips the work when its record already has this ID, which
				' stops the forms from calling each other back and forth. An empty ID is sent when
				' no catalog record is selected.
				Dim mi = f.GetType.GetMethod("selectCatalogRecord")
				If mi IsNot Nothing Then
					Dim id As String = ""
					If catalog.RecordIndex > -1 Then
						id = catalog.ID
					End If
					mi.Invoke(f, {Me, id})
				End If
			End If
		Next

		'update extracted star pointer Index for other open image forms
		If extractedStar IsNot Nothing Then
			For Each f In forms
				If f IsNot Me Then
					Dim mi = f.GetType.GetMethod("selectExtractedRecord")
					If mi IsNot Nothing Then
						mi.Invoke(f, {Me, channel, extractedStar.Index})
					End If
				End If
			Next
		End If

		'update Form StarInfo if open or initialize a new one
		Dim starInfoForm As FormStarInfo = Nothing
		For Each f As Form In Application.OpenForms
			If f.GetType Is GetType(FormStarInfo) Then
				starInfoForm = CType(f, FormStarInfo)
				Exit For
			End If
		Next
		If starInfoForm Is Nothing Then
			starInfoForm = New FormStarInfo
		End If

		starInfoForm.Show()
		' Show comes before setTable so an existing window is brought up and a new one exists when
		' the table is handed over.
		starInfoForm.setTable(tab)
		vbx.Refresh()

		'update clickTime to avoid catalog seraching on new point
		clickTime = Now.Ticks
	End Sub

	Private Sub vbx_MouseDown(sender As Object, e As MouseEventArgs) Handles vbx.MouseDown
		' dragging is reset so the next mouse move with the button held starts a new drag of this
		' click's coordinates.
		If e.Button = MouseButtons.Left And cbStarInfo.Checked Then
			dragging = False
			tab.Rows.Clear()
			add("Channel", (New String() {"Red", "Green", "Blue"})(channel), "")

			Dim index As Integer
			Dim catStarDist As Double = Double.MaxValue 'distance of closest object from the catalog
			Dim extractedStarDist As Double = Double.MaxValue 'distance of closest object from the extraced stars

			Dim ra As Double
			Dim de As Double

			findSextractorStar(e.Location, extractedStar, index, extractedStarDist)

			If extractedStar IsNot Nothing Then
				Dim p As Point = New Point(CInt(extractedStar.X_IMAGE), CInt(extractedStar.Y_IMAGE))
				findCatalogStar(p, catStarDist)
				' catStarDist is squared, so the catalog record counts as the same star only
				' within 1 pixel of the rounded star centroid.
				If Math.Abs(catStarDist) > 1 Then
					catalog.RecordIndex = -1 'star not found in catalog
				End If
				ra = extractedStar.ALPHA_J2000
				de = extractedStar.DELTA_J2000
			Else
				' With no extracted star, the catalog is searched around the click itself; ra and
				' de stay 0 if nothing lies within 7 pixels.
				findCatalogStar(e.Location, catStarDist)
				If catalog.recordValid Then
					ra = catalog.RAJ2000
					de = catalog.DEJ2000
				End If
			End If

			' Measures from the previous click, or from the WCS reference point on the first
			' click, before clickPos is replaced.
			Dim dAngle As Double = AngularSeparation(ra, de, clickPos(0), clickPos(1))
			clickPos(0) = ra
			clickPos(1) = de
			'display angular separation
			tbAngleSeparation.Text = DegreesToDMS(dAngle, " ", " ", String.Empty, 3)
			viewSelections(catStarDist, catalog, extractedStar, extractedStarDist, index)
		End If
	End Sub

	Private dragging As Boolean = False
	Private Sub vbx_MouseMove(sender As Object, e As MouseEventArgs) Handles vbx.MouseMove
		If e.Button = MouseButtons.Left And cbStarInfo.Checked Then
			If dragging = False Then
				dragging = True
				' Dragging copies the last selection's coordinates as tab-separated text, with RA
				' converted from degrees to hours first.
				vbx.DoDragDrop(HoursToHMS(clickPos(0) / 15, " ", " ", String.Empty, 3) + vbTab + DegreesToDMS(clickPos(1), " ", " ", String.Empty, 3), DragDropEffects.Copy)
			End If
		ElseIf e.Button = MouseButtons.None And (New TimeSpan(Now.Ticks - clickTime).TotalMilliseconds > 1000) Then
			'continuously display world coordinates
			If WCS IsNot Nothing Then
				' XYtoSKY loads the results into WCS.RightAscension and WCS.Declination, which are
				' read back right after.
				WCS.XYtoSKY(e.X, e.Y)
				tbRa.Text = HoursToHMS(WCS.RightAscension, " ", " ", String.Empty, 3)
				tbDec.Text = DegreesToDMS(WCS.Declination, " ", " ", String.Empty, 3)
			End If
			tbX.Text = e.X.ToString
			tbY.Text = e.Y.ToString
		End If
	End Sub

	Private Sub vbx_Paint(sender As Object, e As PaintEventArgs) Handles vbx.Paint
		' Drawing order sets layering: axis cross, star overlay, cyan selection marker, red
		' coordinate marker, then the limiting-star box on top.
		Dim g = e.Graphics
		If cbCross.Checked Then
			plotCross(e.Graphics)
		End If

		' Set after plotCross, so only the later overlays are drawn anti-aliased.
		g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
		'overlay star location by selected option
		If flags = plotFlags.flagAllStars Then
			plotAllStars(g)
		ElseIf flags = plotFlags.flagCatalog Then
			plotCatalogStars(g)
		ElseIf flags = plotFlags.flagCommon Then
			plotCommonStars(g)
		ElseIf flags = plotFlags.flagSelected Then
			plotSelectedStars(g)
		End If

		If cbStarInfo.Checked Then
			' starLoc is in image pixels, so each frame maps it to view coordinates and the marker
			' follows zoom and scrolling.
			Dim p = vbx.ImageToView(starLoc)
			g.DrawLine(Pens.Cyan, p.X - 16, p.Y, p.X + 16, p.Y)
			g.DrawLine(Pens.Cyan, p.X, p.Y - 16, p.X, p.Y + 16)
			g.DrawEllipse(Pens.Cyan, p.X - 13, p.Y - 13, 26, 26)
		End If

		If viewCoords Then
			Dim dr As Single = 13
			Dim c = vbx.ImageToView(coordsLoc)
			g.DrawLine(Pens.Red, c.X - dr, c.Y, c.X - dr / 2, c.Y)
			g.DrawLine(Pens.Red, c.X + dr, c.Y, c.X + dr / 2, c.Y)
			g.DrawLine(Pens.Red, c.X, c.Y - dr, c.X, c.Y - dr / 2)
			g.DrawLine(Pens.Red, c.X, c.Y + dr, c.X, c.Y + dr / 2)
			g.DrawEllipse(Pens.Red, c.X - 13, c.Y - 13, 26, 26)
		End If

		If cbLimit.Checked Then
			Dim sizeL As Single = 31
			' The limiting-star box shrinks from 31 to 21 view pixels when zoomed out below 1:1.
			If vbx.Zoom < 1.0 Then
				sizeL = 21
			End If
			Dim dr As Single = sizeL / 2
			Dim n = vbx.ImageToView(New PointF(limitingStars(channel).X_IMAGE, limitingStars(channel).Y_IMAGE))
			g.DrawRectangle(Pens.GreenYellow, n.X - dr, n.Y - dr, sizeL, sizeL)
			g.DrawLine(Pens.GreenYellow, n.X - dr, n.Y, n.X - dr / 2, n.Y)
			g.DrawLine(Pens.GreenYellow, n.X + dr, n.Y, n.X + dr / 2, n.Y)
			g.DrawLine(Pens.GreenYellow, n.X, n.Y - dr, n.X, n.Y - dr / 2)
			g.DrawLine(Pens.GreenYellow, n.X, n.Y + dr, n.X, n.Y + dr / 2)
		End If
	End Sub

	Private Sub vbx_Zoomed(sender As Object, Zoom As Double) Handles vbx.Zoomed
		Dim newText As String
		If vbx.Zoom = 1 Then
			newText = "1:1"
		Else
			' The label is built as den:num from whole-number parts of the zoom and its inverse;
			' for example zoom 0.25 gives num 4 and den 1, shown as "1:4". Zoom 3 gives num 0,
			' forced to 1, and shown as "3:1".
			Dim num As Double = Math.Floor(1 / vbx.Zoom)
			If num = 0 Then num = 1
			Dim den As Double = Math.Floor(vbx.Zoom)
			If den <= 0 Then den = 1
			Dim nums As String = num.ToString("0.0000")
			Dim dens As String = den.ToString("0.0000")
			' Trimming removes the "0.0000"-style padding, so "4.0000" becomes "4".
			nums = nums.Trim({"0"c, "."c})
			dens = dens.Trim({"0"c, "."c})
			newText = dens + ":" + nums
		End If
		Me.Text = filename + " - " + newText
	End Sub

	''' <summary>
	''' Called by reflection from other forms. It finds the record by ID in the view sorted by ID.
	''' It then takes the nearest extracted star at the record's rounded pixel position, and runs
	''' the same display path as a click.
	''' </summary>
	Public Sub selectCatalogRecord(sender As Object, id As String)
		If sender IsNot Me Then 'do not change selected catalog record due to selection in this image form
			If Not (catalog.recordValid AndAlso catalog.ID = id) Then
				catalog.View.RowFilter = ""
				catalog.View.Sort = "ID"
				Dim index = catalog.View.Find(id)
				If index > -1 Then
					catalog.RecordIndex = index
					Dim starPos As New Point(CInt(catalog.X), CInt(catalog.Y))
					Dim extractedStarIndex As Integer
					Dim extractedStarDist As Double = Double.MaxValue
					Dim extractedStar As StarExtractor.star = Nothing
					findSextractorStar(starPos, extractedStar, extractedStarIndex, extractedStarDist)
					viewSelections(0, catalog, extractedStar, extractedStarDist, extractedStarIndex)
				End If
			End If
		End If
	End Sub

	Public Sub selectExtractedRecord(sender As Object, channel As Integer, Index As Integer)
		' Only another form showing the same channel moves the marker, and only when a different
		' star Index was sent. The marker is moved by matching Index in allStars(channel);
		' extractedStar and the table are not changed.
		If sender IsNot Me AndAlso Me.channel = channel Then 'do not change selected catalog record due to selection in this image form
			If extractedStar Is Nothing OrElse extractedStar.Index <> Index Then
				For Each s In allStars(channel)
					If s.Index = Index Then
						starLoc = New PointF(s.X_IMAGE, s.Y_IMAGE)
						vbx.Refresh()
						Exit Sub
					End If
				Next
			End If
		End If
	End Sub

	Private Sub plotAllStars(ByVal g As Graphics)
		Using plotPen As New Pen(Drawing.Color.Lime)
			For Each s In channelExtractedStars
				Dim cp = vbx.ImageToView(New PointF(s.X_IMAGE, s.Y_IMAGE))
				plotS(g, plotPen, cp)
			Next
		End Using
	End Sub

	Private Sub plotCatalogStars(ByVal g As Graphics)
		Using plotPen As New Pen(Color.Cyan)
			' Painting keeps the record that the selection logic has chosen.
			Dim selected As Integer = catalog.RecordIndex
			For Each row As DataRow In catalog.Table.Rows
				Dim cp = vbx.ImageToView(New PointF(CSng(row("X")), CSng(row("Y"))))
				plotS(g, plotPen, cp)
				catalog.moveToNext()
			Next
			catalog.RecordIndex = selected
		End Using
	End Sub

	Private Sub plotCommonStars(ByVal g As Graphics)
		Using plotPen As New Pen(Color.Yellow)
			For Each s In joinedStars
				If s.joined Then
					Dim cp = vbx.ImageToView(New PointF(s.x, s.y))
					plotS(g, plotPen, cp)
				End If
			Next
		End Using
	End Sub

	''' <summary>
	''' Channel 0 shows both acceptance flags: magenta when both are set, lime green for flag 0 only
	''' and light blue for flag 1 only. Channel 1 shows only flag 0 and channel 2 only flag 1.
	''' </summary>
	Private Sub plotSelectedStars(ByVal g As Graphics)

		Using plotPenR As New Pen(Drawing.Color.LimeGreen),
			plotPenG As New Pen(Drawing.Color.LightBlue),
			plotPenRG As New Pen(Drawing.Color.Magenta)
			Dim cp As PointF
			Select Case channel
				Case 0
					For Each s In joinedStars
						If s.quotesAccept(0) And s.quotesAccept(1) Then
							cp = vbx.ImageToView(New PointF(s.x, s.y))
							plotS(g, plotPenRG, cp)
						ElseIf s.quotesAccept(0) Then
							cp = vbx.ImageToView(New PointF(s.x, s.y))
							plotS(g, plotPenR, cp)
						ElseIf s.quotesAccept(1) Then
							cp = vbx.ImageToView(New PointF(s.x, s.y))
							plotS(g, plotPenG, cp)
						End If
					Next
				Case 1
					For Each s In joinedStars
						If s.quotesAccept(0) Then
							cp = vbx.ImageToView(New PointF(s.x, s.y))
							plotS(g, plotPenR, cp)
						End If
					Next
				Case 2
					For Each s In joinedStars
						If s.quotesAccept(1) Then
							cp = vbx.ImageToView(New PointF(s.x, s.y))
							plotS(g, plotPenG, cp)
						End If
					Next
			End Select
		End Using
	End Sub

	''' <summary>
	''' The cross is a fixed 16 view pixels wide, whatever the zoom.
	''' </summary>
	Private Sub plotS(ByVal g As Graphics, ByVal plotPen As Pen, ByVal cp As PointF)
		g.DrawLine(plotPen, cp.X - 8, cp.Y, cp.X + 8, cp.Y)
		g.DrawLine(plotPen, cp.X, cp.Y - 8, cp.X, cp.Y + 8)
	End Sub

	''' <summary>
	''' For each of the four WCS.NESW angles (in degrees), the code draws a red ray from the
	''' reference pixel toward the outer image edge. It then writes the direction letter where that
	''' direction meets an inner frame inset by 24 pixels, so labels stay inside the image.
	''' </summary>
	Private Sub plotCross(ByVal g As Graphics)
		Using font As New Font(Me.Font.FontFamily, 11, FontStyle.Bold, GraphicsUnit.Point)
			Dim format As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
			Dim CropMargin As Integer = 24
			With vbx
				Dim cutFrameExt As New Rectangle(New Point, .Image.Size) 'outer cutting frame
				Dim cutFrameInt As New Rectangle(cutFrameExt.X + CropMargin, cutFrameExt.Y + CropMargin, cutFrameExt.Width - 2 * CropMargin, cutFrameExt.Height - 2 * CropMargin) 'inner cutting frame

				Dim c As New PointF(WCS.CRPIX1, WCS.CRPIX2)
				Dim cv = .ImageToView(c)
				' The largest image side is the ray length, so P1 always lies beyond the image
				' edge for the intersection tests.
				Dim d As Double = Math.Max(.Image.Width, .Image.Height)

				For R = 0 To 3
					Dim alpha As Double = WCS.NESW(R) * (Math.PI / 180)
					Dim sinA As Double = Math.Sin(alpha)
					Dim cosA As Double = Math.Cos(alpha)

					Dim P1x As Double = c.X + d * cosA
					Dim P1y As Double = c.Y + d * sinA

					Dim iX As Double
					Dim iY As Double
					LineFrameIntersect(cutFrameExt.Width / 2, cutFrameExt.Height / 2, P1x, P1y, cutFrameExt, iX, iY)

					Dim Pv = .ImageToView(New PointF(iX, iY))
					g.DrawLine(Pens.Red, cv, Pv)

					LineFrameIntersect(cutFrameInt.X + cutFrameInt.Width / 2, cutFrameInt.Y + cutFrameInt.Height / 2, P1x, P1y, cutFrameInt, iX, iY)
					Pv = .ImageToView(New PointF(iX, iY))
					g.DrawString((New String() {"N", "E", "S", "W"})(R), font, Brushes.Red, Pv, format)
				Next
				format.Dispose()
			End With
		End Using
	End Sub

	''' <summary>
	''' (x, y) is the inside point and (last_x, last_y) the outside one. When the segment crosses a
	''' side of the frame, the crossing point goes into ix/iy. Example: frame 0..99, (50, 50) to
	''' (150, 50) crosses the right side, giving ix 99, iy 50. False is returned only when (x, y)
	''' itself lies outside the frame.
	''' </summary>
	Private Function LineFrameIntersect(x As Double, y As Double, last_x As Double, last_y As Double, frame As Rectangle, ByRef ix As Double, ByRef iy As Double) As Boolean
		Dim xmin As Double = frame.X
		Dim xmax As Double = frame.Right - 1
		Dim ymin As Double = frame.Y
		Dim ymax As Double = frame.Bottom - 1

		If Not (x >= xmin And x <= xmax And y >= ymin And y <= ymax) Then
			Return False
		End If

		If last_x < xmin And x >= xmin Then
			iy = last_y + (y - last_y) * (xmin - last_x) / (x - last_x)
			If iy >= ymin And iy <= ymax Then
				ix = xmin
				Return True
			End If
		ElseIf last_x > xmax And x <= xmax Then
			iy = last_y + (y - last_y) * (xmax - last_x) / (x - last_x)
			If iy >= ymin And iy <= ymax Then
				ix = xmax
				Return True
			End If
		End If

		If last_y < ymin And y >= ymin Then
			ix = last_x + (x - last_x) * (ymin - last_y) / (y - last_y)
			If ix >= xmin And ix <= xmax Then
				iy = ymin
				Return True
			End If
		ElseIf last_y > ymax And y <= ymax Then
			ix = last_x + (x - last_x) * (ymax - last_y) / (y - last_y)
			If ix >= xmin And ix <= xmax Then
				iy = ymax
				Return True
			End If
		End If

		Return True
	End Function

	''' <summary>
	''' Fractional part toward minus infinity, so Frac(-1.25) gives 0.75 rather than -0.25.
	''' </summary>
	Public Shared Function Frac(ByVal x As Double) As Double
		Return x - Math.Floor(x)
	End Function


	Private Sub btnSizeDn_Click(sender As Object, e As EventArgs) Handles btnSizeDn.Click
		resizeView(-1)
	End Sub

	Private Sub btnSizeUp_Click(sender As Object, e As EventArgs) Handles btnSizeUp.Click
		resizeView(+1)
	End Sub

	''' <summary>
	''' Fits the image's aspect ratio into 75% of the working area. For example, a 1920x1080 area
	''' gives 1440x810. For a 3000x2000 image, height limits (1440/3000 = 0.48 &gt; 810/2000 =
	''' 0.405), so the client becomes 1215x810. The form's borders and Panel1's height are then
	''' added.
	''' </summary>
	Private Sub optimalView()
		Dim newWidth As Integer = CInt(SystemInformation.WorkingArea.Width * 0.75)
		Dim newHeight As Integer = CInt(SystemInformation.WorkingArea.Height * 0.75)

		Dim wDim As Integer = vbx.Image.Width
		Dim hDim As Integer = vbx.Image.Height

		Dim ratio As Double = wDim / hDim
		If newWidth / wDim > newHeight / hDim Then
			hDim = newHeight
			wDim = CInt(hDim * ratio)
		Else
			wDim = newWidth
			hDim = CInt(wDim / ratio)
		End If

		Dim BorderW As Integer = Me.Width - Me.ClientRectangle.Width
		Dim BorderH As Integer = Me.Height - Me.ClientRectangle.Height + Panel1.Height
		Me.Size = New Size(wDim + BorderW, hDim + BorderH)
		Me.Refresh()
		' Pending resize messages are processed before the zoom is set, so vbx applies it at its
		' new size.
		Application.DoEvents()

		vbx.Zoom = 0
	End Sub

	''' <summary>
	''' Steps through whole zooms (2, 3, ...) and unit fractions (1/2, 1/3, ...) around 1:1. From 1,
	''' +1 gives numerator 2 and denominator 0, so 2; -1 gives numerator 0 and denominator 2, so
	''' 1/2. From 1/2, +1 gives denominator 1, so 1/1 = 1.
	''' </summary>
	Private Sub resizeView(incr As Integer)
		Dim factor As Double = vbx.Zoom
		Dim numerator As Integer = CInt(Math.Floor(factor)) 'numerator of zoom factor
		Dim denominator As Integer = CInt(Math.Floor(1 / factor)) 'denominater of view to image resolution
		If incr > 0 Then
			If factor >= vbx.MaxZoom Then Exit Sub
			If denominator = 0 Or numerator > 0 Then numerator += 1
			denominator -= 1
			' Stepping up from 1/1 would leave both parts zero, so the numerator is forced to 1.
			If denominator = 0 And numerator = 0 Then numerator = 1
		Else
			If factor <= vbx.MinZoom Then Exit Sub
			numerator -= 1
			denominator += 1
		End If
		Dim newFactor As Double
		If numerator > 0 Then newFactor = numerator Else newFactor = 1 / denominator
		vbx.Zoom = newFactor
	End Sub

	Private Sub cbStarInfo_CheckedChanged(sender As Object, e As EventArgs) Handles cbStarInfo.CheckedChanged
		If cbStarInfo.Checked Then
			vbx.Cursor = Cursors.Cross
		Else
			vbx.Cursor = Cursors.Arrow
		End If
		vbx.Refresh()
	End Sub

	''' <summary>
	''' calculate the observation angle of two celestial coordinates in degrees
	''' </summary>
	''' <param name="RA1degrees"></param>
	''' <param name="DEC1"></param>
	''' <param name="RA2degrees"></param>
	''' <param name="DEC2"></param>
	''' <returns></returns>
	Public Shared Function AngularSeparation(RA1degrees As Double, DEC1 As Double, RA2degrees As Double, DEC2 As Double) As Double
		Dim RA1 = RA1degrees * Math.PI / 180
		Dim RA2 = RA2degrees * Math.PI / 180

		Dim C1 = DEC1 * Math.PI / 180
		Dim C2 = DEC2 * Math.PI / 180

		Dim R = Math.Abs(Math.Atan(Math.Sqrt((Math.Cos(C2) ^ 2) * (Math.Sin(RA2 - RA1) ^ 2) + (Math.Cos(C1) * Math.Sin(C2) - (Math.Sin(C1) * Math.Cos(C2) * Math.Cos(RA2 - RA1))) ^ 2) / (Math.Sin(C1) * Math.Sin(C2) + (Math.Cos(C1) * Math.Cos(C2) * Math.Cos(RA2 - RA1))))) * 180 / Math.PI Mod 360
		Return R
	End Function

	Private Sub trkTarget_MouseUp(sender As Object, e As MouseEventArgs) Handles trkTarget.MouseUp
		' Slider values are scaled back (target / 100, shadows / 10). The image is re-rendered
		' only on mouse up, not on each slider tick.
		imageTarget = trkTarget.Value / 100
		If img IsNot Nothing Then
			vbx.Render(New ScreenTransferFunction(img, imageShadows, imageTarget))
			vbx.Refresh()
		End If
	End Sub

	Private Sub trkShadows_MouseUp(sender As Object, e As MouseEventArgs) Handles trkShadows.MouseUp
		imageShadows = trkShadows.Value / 10
		If img IsNot Nothing Then
			vbx.Render(New ScreenTransferFunction(img, imageShadows, imageTarget))
			vbx.Refresh()
		End If
	End Sub

	Private Sub lblTargetDefault_Click(sender As Object, e As EventArgs) Handles lblTargetDefault.Click
		imageTarget = ScreenTransferFunction.TARGET_BKG
		trkTarget.Value = CInt(imageTarget * 100)
		If img IsNot Nothing Then
			vbx.Render(New ScreenTransferFunction(img, imageShadows, imageTarget))
			vbx.Refresh()
		End If
	End Sub

	Private Sub lblShadowsDefault_Click(sender As Object, e As EventArgs) Handles lblShadowsDefault.Click
		imageShadows = ScreenTransferFunction.SHADOWS_CLIP
		trkShadows.Value = CInt(imageShadows * 10)
		If img IsNot Nothing Then
			vbx.Render(New ScreenTransferFunction(img, imageShadows, imageTarget))
			vbx.Refresh()
		End If
	End Sub

	Private Sub btnRot_Click(sender As Object, e As EventArgs) Handles btnRot.Click
		' Toggles between no flip and rotation; other geometry values also switch back to None.
		If vbx.Geometry = View.ImageFlip.None Then
            vbx.Geometry = View.ImageFlip.Rotate
        Else
			vbx.Geometry = View.ImageFlip.None
		End If
	End Sub

	Private Sub cbLimit_CheckedChanged(sender As Object, e As EventArgs) Handles cbLimit.CheckedChanged
		vbx.Refresh()
	End Sub

	Private Sub btnStarPos_Click(sender As Object, e As EventArgs) Handles btnStarPos.Click
		Dim fc As FormCoords = Nothing
		'check if FormCoords is already open
		For Each f As Form In Application.OpenForms
			If f.GetType Is GetType(FormCoords) Then
				fc = CType(f, FormCoords)
				Exit For
			End If
		Next
		' An open FormCoords is reused so only one exists, and it is filled with the current
		' coordinates.
		If fc Is Nothing Then fc = New FormCoords
		fc.Show()
		fc.RA = coords(0)
		fc.DE = coords(1)
	End Sub

	''' <summary>
	''' Stores the given coordinates for the next FormCoords opening. It projects them to image
	''' pixels through WCS.SKYtoXY and shows the red marker until ResetCoordView.
	''' </summary>
	Public Sub SetCoordView(ra As Double, de As Double)
		viewCoords = True
		coords(0) = ra
		coords(1) = de
		WCS.SKYtoXY(ra, de)
		coordsLoc.X = CSng(WCS.X)
		coordsLoc.Y = CSng(WCS.Y)
		vbx.Refresh()
	End Sub

	Public Sub ResetCoordView()
		viewCoords = False
		vbx.Refresh()
	End Sub

	''' <summary>
	''' none is the default value of the flags field, so no star overlay is drawn until a radio
	''' button is checked.
	''' </summary>
	Private Enum plotFlags
		none
		flagAllStars
		flagCommon
		flagCatalog
		flagSelected
	End Enum
End Class
