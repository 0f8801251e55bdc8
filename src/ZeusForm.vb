' A Windows Forms control that keeps an off-screen bitmap canvas, draws shapes, text, polygons and
' loaded images into it through integer-indexed calls, and copies the canvas to the screen when
' painted or when asked. Drawing methods write either to bmg, which draws on bm, or to an image
' slot's own tg, and then call Invalidate when UpdateAuto is 1; with any other value the caller
' must use BlitScreen to show changes. Images, polygons, labels, text boxes and buttons live in
' paired arrays: an object array and an Integer array in which 1 marks a created slot, and the
' creation methods grow both together with ReDim Preserve. The mouse handlers record positions and
' count events, and the MDownFlag, MUpFlag and MMoveFlag getters return those counts and reset
' them, so a polling loop sees each batch of events once.
Imports System.Drawing.Design
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports System.Timers

Public Class ZeusForm
  Inherits Control
  ''' <summary>
  ''' Canvas size that cls, Reset and SetRes fill with the background; the constructor and SetRes
  ''' keep it equal to the size of bm.
  ''' </summary>
  Public sizex As Integer
  Public sizey As Integer
  ''' <summary>
  ''' Event counters that the mouse handlers raise and cap at 1000000, and that the matching
  ''' properties clear when read.
  ''' </summary>
  Public tMDownFlag As Integer = 0
  Public tMUpFlag As Integer = 0
  Public tMMoveFlag As Integer = 0
  ''' <summary>
  ''' tMX and tMY hold the last mouse-down position; tMMX and tMMY hold the latest position seen on
  ''' down, move or up.
  ''' </summary>
  Public tMX As Integer = 0
  Public tMY As Integer = 0
  Public tMMX As Integer = 0
  Public tMMY As Integer = 0
  Public tMUX As Integer = 0
  Public tMUY As Integer = 0

  ''' <summary>
  ''' Text defaults that are applied only when a new text box or label is created, so changing them
  ''' later leaves existing controls alone; Reset restores them.
  ''' </summary>
  Public tWordWrap As Boolean = False
  Public tMultiLine As Boolean = True
  Public tAlign As HorizontalAlignment = HorizontalAlignment.Left
  Public tAlignL As Drawing.ContentAlignment = Drawing.ContentAlignment.TopLeft
  Public tScroll As ScrollBars = ScrollBars.None
  ''' <summary>
  ''' tg draws straight onto the control surface; the constructor gets it from CreateGraphics and
  ''' SetRes recreates it.
  ''' </summary>
  Dim tg As Drawing.Graphics
  ''' <summary>
  ''' The off-screen canvas; its starting 240 by 268 size matches the Size, sizex and sizey set in
  ''' the constructor.
  ''' </summary>
  Dim bm As Bitmap = New Bitmap(240, 268)
  Public curfont As Drawing.Font
  Public bmg As Drawing.Graphics
  ''' <summary>
  ''' BrushText draws text, BGBrush clears the canvas and the box behind DrawText, penBrush fills
  ''' shapes and penRect outlines them; the mForm fields below mirror their colors so the color
  ''' properties can return what was set.
  ''' </summary>
  Dim BrushText As Drawing.SolidBrush
  Dim BGBrush As Drawing.SolidBrush
  Dim penBrush As Drawing.SolidBrush
  Dim penRect As Drawing.Pen
  Dim mFormBGColor As New Drawing.Color
  Dim mFormTextColor As New Drawing.Color
  Dim mFormPenColor As New Drawing.Color
  Dim mFormBrushColor As New Drawing.Color
  ''' <summary>
  ''' 1 makes every drawing call invalidate the control; any other value defers display to
  ''' BlitScreen.
  ''' </summary>
  Dim mAutoUpdate As Integer = 1

  ''' <summary>
  ''' Each object array is paired with an Integer array where 1 marks a created slot; both start
  ''' with 11 elements, indices 0 to 10.
  ''' </summary>
  Public ZeusLabelArray(10) As Label
  Public ZeusLabels(10) As Integer
  Public ZeusButtonArray(10) As ZeusButton
  Public ZeusButtons(10) As Integer
  Public ZeusTextBoxArray(10) As TextBox
  Public ZeusTextBoxes(10) As Integer
  Public ZeusImageArray(10) As ZeusImage
  Public ZeusImages(10) As Integer
  Public ZeusPolyArray(10) As ZeusPoly
  Public ZeusPolys(10) As Integer

  ''' <summary>
  ''' Replaces the canvas with a blank x by y bitmap filled with the background brush, resizes the
  ''' control to match and rebuilds bmg over the new bitmap, so everything drawn before is lost.
  ''' </summary>
  Public Sub SetRes(ByVal x As Integer, ByVal y As Integer)
    ' The old bitmap is freed first, and bmg still targets it until it is rebuilt below, so
    ' nothing may draw between these steps.
    bm.Dispose()
    bm = New Bitmap(x, y)
    sizex = x
    sizey = y
    Me.Width = x
    Me.Height = y
    bmg.Dispose()
    bmg = Drawing.Graphics.FromImage(bm)
    bmg.FillRectangle(BGBrush, 0, 0, sizex, sizey)
    ' tg is recreated so the screen graphics covers the control at its new size.
    tg.Dispose()
    tg = Me.CreateGraphics
  End Sub

  ''' <summary>
  ''' Appends a vertex to a polygon slot; an index past the array end or a slot not made by
  ''' ZeusCreatePoly is ignored.
  ''' </summary>
  Public Sub ZeusAddPoint(ByVal myitem As Integer, ByVal tx As Integer, ByVal ty As Integer)
    If myitem >= ZeusPolyArray.Length Then Exit Sub
    If ZeusPolys(myitem) = 0 Then Exit Sub
    ZeusPolyArray(myitem).AddPoint(tx, ty)
  End Sub

  ''' <summary>
  ''' Creates a polygon slot or empties an existing one. For example, myitem 15 with 11-element
  ''' arrays grows both arrays to upper bound 25 (26 elements) and keeps their contents; reusing a
  ''' slot clears only its vertices and keeps its pen and brush colors.
  ''' </summary>
  Public Sub ZeusCreatePoly(ByVal myitem As Integer)
    If myitem < 0 Then Exit Sub
    If myitem >= ZeusPolyArray.Length Then
      ReDim Preserve ZeusPolyArray(myitem + 10)
      ReDim Preserve ZeusPolys(myitem + 10)
    End If
    If ZeusPolys(myitem) = 0 Then
      ZeusPolys(myitem) = 1
      ZeusPolyArray(myitem) = New ZeusPoly
    Else
      ZeusPolys(myitem) = 1
      ZeusPolyArray(myitem).ClearPoints()
    End If
  End Sub

  ''' <summary>
  ''' Outlines a polygon on the canvas using the polygon's own PolypenRect, not the form pen; a
  ''' polygon with no points or only one point is skipped without error.
  ''' </summary>
  Public Sub DrawPoly(ByVal Index As Integer)
    If Index >= ZeusPolyArray.Length Then Exit Sub
    If ZeusPolys(Index) = 0 Then Exit Sub
    If Not ZeusPolyArray(Index).ArrayPoints Is Nothing Then
      If ZeusPolyArray(Index).ArrayPoints.Length < 2 Then Exit Sub
      bmg.DrawPolygon(ZeusPolyArray(Index).PolypenRect, ZeusPolyArray(Index).ArrayPoints)
      If mAutoUpdate = 1 Then Me.Invalidate()
    End If
  End Sub
  ''' <summary>
  ''' Draws a shifted copy so the stored points stay unchanged and the same shape can be drawn at
  ''' many places; a vertex at (5,7) with xpos 10 and ypos 20 lands at (15,27).
  ''' </summary>
  Public Sub DrawPoly(ByVal Index As Integer, ByVal xpos As Integer, ByVal ypos As Integer)
    If Index >= ZeusPolyArray.Length Then Exit Sub
    If ZeusPolys(Index) = 0 Then Exit Sub
    If Not ZeusPolyArray(Index).ArrayPoints Is Nothing Then
      If ZeusPolyArray(Index).ArrayPoints.Length < 2 Then Exit Sub
      Dim tpoly(ZeusPolyArray(Index).ArrayPoints.Length - 1) As Point
      Dim myindex As Integer = 0
      For myindex = 0 To ZeusPolyArray(Index).ArrayPoints.Length - 1
        tpoly(myindex).X = ZeusPolyArray(Index).ArrayPoints(myindex).X + xpos
        tpoly(myindex).Y = ZeusPolyArray(Index).ArrayPoints(myindex).Y + ypos
      Next
      bmg.DrawPolygon(ZeusPolyArray(Index).PolypenRect, tpoly)
      If mAutoUpdate = 1 Then Me.Invalidate()
    End If
  End Sub

  ''' <summary>
  ''' Fills the polygon with its own PolypenBrush; the guards match DrawPoly.
  ''' </summary>
  Public Sub DrawfillPoly(ByVal Index As Integer)
    If Index >= ZeusPolyArray.Length Then Exit Sub
    If ZeusPolys(Index) = 0 Then Exit Sub
    If Not ZeusPolyArray(Index).ArrayPoints Is Nothing Then
      If ZeusPolyArray(Index).ArrayPoints.Length < 2 Then Exit Sub
      bmg.FillPolygon(ZeusPolyArray(Index).PolypenBrush, ZeusPolyArray(Index).ArrayPoints)
      If mAutoUpdate = 1 Then Me.Invalidate()
    End If
  End Sub
  ''' <summary>
  ''' Same offset copy as the DrawPoly overload, filled instead of outlined.
  ''' </summary>
  Public Sub DrawfillPoly(ByVal Index As Integer, ByVal xpos As Integer, ByVal ypos As Integer)
    If Index >= ZeusPolyArray.Length Then Exit Sub
    If ZeusPolys(Index) = 0 Then Exit Sub
    If Not ZeusPolyArray(Index).ArrayPoints Is Nothing Then
      If ZeusPolyArray(Index).ArrayPoints.Length < 2 Then Exit Sub
      Dim tpoly(ZeusPolyArray(Index).ArrayPoints.Length - 1) As Point
      Dim myindex As Integer = 0
      For myindex = 0 To ZeusPolyArray(Index).ArrayPoints.Length - 1
        tpoly(myindex).X = ZeusPolyArray(Index).ArrayPoints(myindex).X + xpos
        tpoly(myindex).Y = ZeusPolyArray(Index).ArrayPoints(myindex).Y + ypos
      Next
      bmg.FillPolygon(ZeusPolyArray(Index).PolypenBrush, tpoly)
      If mAutoUpdate = 1 Then Me.Invalidate()
    End If
  End Sub

  ''' <summary>
  ''' Draws into image slot timg through its tg, so the shape appears on the canvas only when that
  ''' image is later drawn with DrawBitmap; timg must name a slot whose tg exists.
  ''' </summary>
  Public Sub BitMapDrawPoly(ByVal timg As Integer, ByVal Index As Integer)
    If Index >= ZeusPolyArray.Length Then Exit Sub
    If ZeusPolys(Index) = 0 Then Exit Sub
    If Not ZeusPolyArray(Index).ArrayPoints Is Nothing Then
      If ZeusPolyArray(Index).ArrayPoints.Length < 2 Then Exit Sub
      ZeusImageArray(timg).tg.DrawPolygon(ZeusPolyArray(Index).PolypenRect, ZeusPolyArray(Index).ArrayPoints)
      If mAutoUpdate = 1 Then Me.Invalidate()
    End If
  End Sub
  ''' <summary>
  ''' Offset version of the image-slot outline; the stored points are not moved.
  ''' </summary>
  Public Sub BitMapDrawPoly(ByVal timg As Integer, ByVal Index As Integer, ByVal xpos As Integer, ByVal ypos As Integer)
    If Index >= ZeusPolyArray.Length Then Exit Sub
    If ZeusPolys(Index) = 0 Then Exit Sub
    If Not ZeusPolyArray(Index).ArrayPoints Is Nothing Then
      If ZeusPolyArray(Index).ArrayPoints.Length < 2 Then Exit Sub
      Dim tpoly(ZeusPolyArray(Index).ArrayPoints.Length - 1) As Point
      Dim myindex As Integer = 0
      For myindex = 0 To ZeusPolyArray(Index).ArrayPoints.Length - 1
        tpoly(myindex).X = ZeusPolyArray(Index).ArrayPoints(myindex).X + xpos
        tpoly(myindex).Y = ZeusPolyArray(Index).ArrayPoints(myindex).Y + ypos
      Next
      ZeusImageArray(timg).tg.DrawPolygon(ZeusPolyArray(Index).PolypenRect, tpoly)
      If mAutoUpdate = 1 Then Me.Invalidate()
    End If
  End Sub

  ''' <summary>
  ''' Fills the polygon into image slot timg using the polygon's brush.
  ''' </summary>
  Public Sub BitMapDrawfillPoly(ByVal timg As Integer, ByVal Index As Integer)
    If Index >= ZeusPolyArray.Length Then Exit Sub
    If ZeusPolys(Index) = 0 Then Exit Sub
    If Not ZeusPolyArray(Index).ArrayPoints Is Nothing Then
      If ZeusPolyArray(Index).ArrayPoints.Length < 2 Then Exit Sub
      ZeusImageArray(timg).tg.FillPolygon(ZeusPolyArray(Index).PolypenBrush, ZeusPolyArray(Index).ArrayPoints)
      If mAutoUpdate = 1 Then Me.Invalidate()
    End If
  End Sub
  ''' <summary>
  ''' Offset version of the image-slot fill, built from a translated copy of the points.
  ''' </summary>
  Public Sub BitMapDrawfillPoly(ByVal timg As Integer, ByVal Index As Integer, ByVal xpos As Integer, ByVal ypos As Integer)
    If Index >= ZeusPolyArray.Length Then Exit Sub
    If ZeusPolys(Index) = 0 Then Exit Sub
    If Not ZeusPolyArray(Index).ArrayPoints Is Nothing Then
      If ZeusPolyArray(Index).ArrayPoints.Length < 2 Then Exit Sub
      Dim tpoly(ZeusPolyArray(Index).ArrayPoints.Length - 1) As Point
      Dim myindex As Integer = 0
      For myindex = 0 To ZeusPolyArray(Index).ArrayPoints.Length - 1
        tpoly(myindex).X = ZeusPolyArray(Index).ArrayPoints(myindex).X + xpos
        tpoly(myindex).Y = ZeusPolyArray(Index).ArrayPoints(myindex).Y + ypos
      Next
      ZeusImageArray(timg).tg.FillPolygon(ZeusPolyArray(Index).PolypenBrush, tpoly)

      If mAutoUpdate = 1 Then Me.Invalidate()
    End If
  End Sub

  ''' <summary>
  ''' As the default property, indexing the control itself, as in form(3), reads or sets polygon 3's
  ''' outline color; the setter ignores missing slots, while the getter reads the slot directly.
  ''' </summary>
  Default Public Property PolyPenColor(ByVal Index As Integer) As Drawing.Color
    Get
      Return ZeusPolyArray(Index).PolypenRect.Color
    End Get
    Set(ByVal Value As Drawing.Color)
      If Index >= ZeusPolyArray.Length Then Exit Property
      If ZeusPolys(Index) = 0 Then Exit Property
      ZeusPolyArray(Index).PolypenRect.Color = Value
    End Set
  End Property
  ''' <summary>
  ''' Fill color used by DrawfillPoly and BitMapDrawfillPoly for this polygon.
  ''' </summary>
  Public Property PolyBrushColor(ByVal Index As Integer) As Drawing.Color
    Get
      Return ZeusPolyArray(Index).PolypenBrush.Color
    End Get
    Set(ByVal Value As Drawing.Color)
      If Index >= ZeusPolyArray.Length Then Exit Property
      If ZeusPolys(Index) = 0 Then Exit Property
      ZeusPolyArray(Index).PolypenBrush.Color = Value
    End Set
  End Property

  ''' <summary>
  ''' Uses the same color as both the low and high key, so exactly that RGB value, for example
  ''' (255,0,255), becomes transparent when DrawBitmap draws the image through ia.
  ''' </summary>
  Public Sub SetBitmapColor(ByVal titem As Integer, ByVal tred As Integer, ByVal tgreen As Integer, ByVal tblue As Integer)
    If titem >= ZeusImageArray.Length Then Exit Sub
    If ZeusImages(titem) = 0 Then Exit Sub
    ZeusImageArray(titem).ia.SetColorKey(Drawing.Color.FromArgb(tred, tgreen, tblue), Drawing.Color.FromArgb(tred, tgreen, tblue))
  End Sub
  ''' <summary>
  ''' Removes the transparent color so the image draws fully opaque again.
  ''' </summary>
  Public Sub ClearBitmapColor(ByVal titem As Integer)
    If titem >= ZeusImageArray.Length Then Exit Sub
    If ZeusImages(titem) = 0 Then Exit Sub
    ZeusImageArray(titem).ia.ClearColorKey()
  End Sub

  ''' <summary>
  ''' Sets the pixel rectangle of the source image that DrawBitmap copies from.
  ''' </summary>
  Public Sub SetBitmapSource(ByVal titem As Integer, ByVal xpos As Integer, ByVal ypos As Integer, ByVal W As Integer, ByVal H As Integer)
    If titem >= ZeusImageArray.Length Then Exit Sub
    If ZeusImages(titem) = 0 Then Exit Sub
    ZeusImageArray(titem).srcY = ypos
    ZeusImageArray(titem).srcX = xpos
    ZeusImageArray(titem).srcW = W
    ZeusImageArray(titem).srcH = H
  End Sub

  ''' <summary>
  ''' Sets the target rectangle; DrawBitmap overwrites its X and Y with its own position arguments,
  ''' so only the width and height set here carry over to drawing.
  ''' </summary>
  Public Sub SetBitmapTarget(ByVal titem As Integer, ByVal xpos As Integer, ByVal ypos As Integer, ByVal W As Integer, ByVal H As Integer)
    If titem >= ZeusImageArray.Length Then Exit Sub
    If ZeusImages(titem) = 0 Then Exit Sub
    ZeusImageArray(titem).targY = ypos
    ZeusImageArray(titem).targX = xpos
    ZeusImageArray(titem).targWidth = W
    ZeusImageArray(titem).targHeight = H
  End Sub
  ''' <summary>
  ''' Gives slot myitem a blank twidth by theight bitmap plus a graphics for drawing into it, and
  ''' resets the source and target to the whole image at the origin; a 64 by 32 bitmap gets source
  ''' (0,0,64,32) and target (0,0,64,32).
  ''' </summary>
  Public Function ZeusCreateBitMap(ByVal myitem As Integer, ByVal twidth As Integer, ByVal theight As Integer) As Integer
    If myitem >= 0 Then
      'expand the image array when needed
      If myitem >= ZeusImageArray.Length Then
        ReDim Preserve ZeusImageArray(myitem + 10)
        ReDim Preserve ZeusImages(myitem + 10)
      End If
      If ZeusImages(myitem) = 0 Then
        ZeusImages(myitem) = 1
        ZeusImageArray(myitem) = New ZeusImage
      End If
      ' The previous graphics is freed before its bitmap, and the bitmap only when imageloaded
      ' says one is held.
      If Not ZeusImageArray(myitem).tg Is Nothing Then ZeusImageArray(myitem).tg.Dispose()
      If ZeusImageArray(myitem).imageloaded = 1 Then
        If Not ZeusImageArray(myitem).img Is Nothing Then ZeusImageArray(myitem).img.Dispose()
      End If
      ZeusImageArray(myitem).img = New Bitmap(twidth, theight)
      ZeusImageArray(myitem).tg = Drawing.Graphics.FromImage(ZeusImageArray(myitem).img)
      ZeusImageArray(myitem).srcY = 0
      ZeusImageArray(myitem).srcX = 0
      ZeusImageArray(myitem).srcW = ZeusImageArray(myitem).img.Width
      ZeusImageArray(myitem).srcH = ZeusImageArray(myitem).img.Height
      ZeusImageArray(myitem).targX = 0
      ZeusImageArray(myitem).targY = 0
      ZeusImageArray(myitem).targHeight = ZeusImageArray(myitem).srcH
      ZeusImageArray(myitem).targWidth = ZeusImageArray(myitem).srcW
      ZeusImageArray(myitem).imageloaded = 1
      Return myitem
    End If
  End Function


  ''' <summary>
  ''' Loads a file into a slot and sets explicit source and target rectangles; if loading fails,
  ''' imageloaded stays 0 and DrawBitmap skips the slot even though these sizes are stored.
  ''' </summary>
  Public Function ZeusAddBitmap(ByVal myitem As Integer, ByVal targX As Integer, ByVal targY As Integer, ByVal targW As Integer, ByVal targH As Integer, ByVal srcX As Integer, ByVal srcY As Integer, ByVal srcW As Integer, ByVal srcH As Integer, ByVal myfile As String) As Integer
    If myitem >= 0 Then
      'expand the image array when needed
      If myitem >= ZeusImageArray.Length Then
        ReDim Preserve ZeusImageArray(myitem + 10)
        ReDim Preserve ZeusImages(myitem + 10)
      End If
      If ZeusImages(myitem) = 0 Then
        ZeusImages(myitem) = 1
        ZeusImageArray(myitem) = New ZeusImage
      End If
      ZeusImageArray(myitem).LoadBitmap(myfile)
      ZeusImageArray(myitem).srcY = srcY
      ZeusImageArray(myitem).srcX = srcX
      ZeusImageArray(myitem).srcW = srcW
      ZeusImageArray(myitem).srcH = srcH
      ZeusImageArray(myitem).targX = targX
      ZeusImageArray(myitem).targY = targY
      ZeusImageArray(myitem).targHeight = targH
      ZeusImageArray(myitem).targWidth = targW
      ' Visible is set False in every load path and is not read by the drawing methods here.
      ZeusImageArray(myitem).Visible = False
      Return myitem
    End If
  End Function
  ''' <summary>
  ''' The source starts at the image origin, while srcW and srcH keep the full image size that
  ''' LoadBitmap set, so the whole image is scaled into the given target.
  ''' </summary>
  Public Function ZeusAddBitmap(ByVal myitem As Integer, ByVal targX As Integer, ByVal targY As Integer, ByVal targW As Integer, ByVal targH As Integer, ByVal myfile As String) As Integer
    If myitem >= 0 Then
      'expand the image array when needed
      If myitem >= ZeusImageArray.Length Then
        ReDim Preserve ZeusImageArray(myitem + 10)
        ReDim Preserve ZeusImages(myitem + 10)
      End If
      If ZeusImages(myitem) = 0 Then
        ZeusImages(myitem) = 1
        ZeusImageArray(myitem) = New ZeusImage
      End If
      ZeusImageArray(myitem).LoadBitmap(myfile)
      ZeusImageArray(myitem).srcY = 0
      ZeusImageArray(myitem).srcX = 0
      ZeusImageArray(myitem).targX = targX
      ZeusImageArray(myitem).targY = targY
      ZeusImageArray(myitem).targHeight = targH
      ZeusImageArray(myitem).targWidth = targW
      ZeusImageArray(myitem).Visible = False
      Return myitem
    End If
  End Function
  ''' <summary>
  ''' Frees the pixel data and clears imageloaded, but the slot object and its ZeusImages mark
  ''' remain, so DrawBitmap skips it and a later load reuses it; tg is not disposed here.
  ''' </summary>
  Public Sub ZeusDisposeBitmap(ByVal myitem As Integer)
    If myitem < 0 Then Exit Sub
    If myitem >= ZeusImageArray.Length Then Exit Sub
    If ZeusImageArray(myitem) Is Nothing Then Exit Sub
    If ZeusImageArray(myitem).imageloaded = 1 Then  ' check if image is loaded
      ZeusImageArray(myitem).imageloaded = 0
      If Not ZeusImageArray(myitem).img Is Nothing Then ZeusImageArray(myitem).img.Dispose()
    End If
  End Sub
  ''' <summary>
  ''' Walks every slot including empty ones, which ZeusDisposeBitmap skips because they are Nothing.
  ''' </summary>
  Public Sub ZeusDisposeAllBitmaps()
    Dim myitem As Integer
    For myitem = 0 To ZeusImageArray.Length - 1   ' dispose all bitmaps
      ZeusDisposeBitmap(myitem)
    Next
  End Sub
  ''' <summary>
  ''' Loads a file at its natural size and places it at the origin, with the target size equal to
  ''' the source size.
  ''' </summary>
  Public Function ZeusAddBitmap(ByVal myitem As Integer, ByVal myfile As String) As Integer
    If myitem >= 0 Then
      'expand the image array when needed
      If myitem >= ZeusImageArray.Length Then
        ReDim Preserve ZeusImageArray(myitem + 10)
        ReDim Preserve ZeusImages(myitem + 10)
      End If
      If ZeusImages(myitem) = 0 Then
        ZeusImages(myitem) = 1
        ZeusImageArray(myitem) = New ZeusImage
      End If
      ZeusImageArray(myitem).LoadBitmap(myfile)
      ZeusImageArray(myitem).srcY = 0
      ZeusImageArray(myitem).srcX = 0
      ZeusImageArray(myitem).targX = 0
      ZeusImageArray(myitem).targY = 0
      ZeusImageArray(myitem).targHeight = ZeusImageArray(myitem).srcH
      ZeusImageArray(myitem).targWidth = ZeusImageArray(myitem).srcW
      ZeusImageArray(myitem).Visible = False
      Return myitem
    End If
  End Function

  ''' <summary>
  ''' Loads the image from a resource embedded in the named assembly instead of a file, with the
  ''' same defaults as the file-only overload.
  ''' </summary>
  Public Function ZeusAddBitmap(ByVal myitem As Integer, ByVal myresource As String, ByVal myfile As String) As Integer
    If myitem >= 0 Then
      'expand the image array when needed
      If myitem >= ZeusImageArray.Length Then
        ReDim Preserve ZeusImageArray(myitem + 10)
        ReDim Preserve ZeusImages(myitem + 10)
      End If
      If ZeusImages(myitem) = 0 Then
        ZeusImages(myitem) = 1
        ZeusImageArray(myitem) = New ZeusImage
      End If
      ZeusImageArray(myitem).LoadBitmapResource(myresource, myfile)
      ZeusImageArray(myitem).srcY = 0
      ZeusImageArray(myitem).srcX = 0
      ZeusImageArray(myitem).targX = 0
      ZeusImageArray(myitem).targY = 0
      ZeusImageArray(myitem).targHeight = ZeusImageArray(myitem).srcH
      ZeusImageArray(myitem).targWidth = ZeusImageArray(myitem).srcW
      ZeusImageArray(myitem).Visible = False
      Return myitem
    End If
  End Function
  ''' <summary>
  ''' Copies the source rectangle of image Index onto the canvas, scaled into the target rectangle
  ''' through ia; a 32 by 32 source with a 64 by 64 target draws at double size. The position is
  ''' stored in targrect before the loaded check, so it persists even when nothing is drawn.
  ''' </summary>
  Public Sub DrawBitmap(ByVal Index As Integer, ByVal xpos As Integer, ByVal ypos As Integer)
    If Index >= ZeusImageArray.Length Then Exit Sub
    If ZeusImages(Index) = 0 Then Exit Sub
    ZeusImageArray(Index).targrect.X = xpos
    ZeusImageArray(Index).targrect.Y = ypos

    If ZeusImageArray(Index).imageloaded = 0 Then Exit Sub
    bmg.DrawImage(ZeusImageArray(Index).img, ZeusImageArray(Index).targrect, ZeusImageArray(Index).srcX, ZeusImageArray(Index).srcY, ZeusImageArray(Index).srcW, ZeusImageArray(Index).srcH, GraphicsUnit.Pixel, ZeusImageArray(Index).ia)
    If mAutoUpdate = 1 Then Me.Invalidate()
  End Sub
  ''' <summary>
  ''' Draws image Index into image timg instead of the canvas, using the same source, target and
  ''' color key; timg must name a slot whose tg exists.
  ''' </summary>
  Public Sub DrawBitmap(ByVal timg As Integer, ByVal Index As Integer, ByVal xpos As Integer, ByVal ypos As Integer)
    If Index >= ZeusImageArray.Length Then Exit Sub
    If ZeusImages(Index) = 0 Then Exit Sub
    ZeusImageArray(Index).targrect.X = xpos
    ZeusImageArray(Index).targrect.Y = ypos
    If ZeusImageArray(Index).imageloaded = 0 Then Exit Sub
    ZeusImageArray(timg).tg.DrawImage(ZeusImageArray(Index).img, ZeusImageArray(Index).targrect, ZeusImageArray(Index).srcX, ZeusImageArray(Index).srcY, ZeusImageArray(Index).srcW, ZeusImageArray(Index).srcH, GraphicsUnit.Pixel, ZeusImageArray(Index).ia)
    If mAutoUpdate = 1 Then Me.Invalidate()
  End Sub

  ''' <summary>
  ''' Vertex list plus its own outline pen and fill brush; PointCount always equals the length of
  ''' ArrayPoints.
  ''' </summary>
  Public Class ZeusPoly
    Public ArrayPoints() As Point
    Dim PointCount As Integer = 0
    Public PolypenBrush As New SolidBrush(Drawing.Color.Black)
    Public PolypenRect As New Drawing.Pen(Drawing.Color.Black)
    Public Sub AddPoint(ByVal tx As Integer, ByVal ty As Integer)
      ' The array grows by one element per call, so each add copies all existing vertices.
      ReDim Preserve ArrayPoints(PointCount)
      ArrayPoints(PointCount).X = tx
      ArrayPoints(PointCount).Y = ty
      PointCount = PointCount + 1
    End Sub
    ''' <summary>
    ''' Leaving ArrayPoints as Nothing makes every drawing method skip the polygon until points are
    ''' added again.
    ''' </summary>
    Public Sub ClearPoints()
      ArrayPoints = Nothing
      PointCount = 0
    End Sub
  End Class
  ''' <summary>
  ''' One image slot: the bitmap, a graphics drawing into it, source pixel rectangle, target
  ''' rectangle and draw attributes. imageloaded is 1 only while img holds a bitmap that was created
  ''' or loaded successfully.
  ''' </summary>
  Public Class ZeusImage
    Public imageloaded As Integer = 0
    Public srcX As Integer = 0
    Public srcY As Integer = 0
    Public srcH As Integer = 32
    Public srcW As Integer = 32
    Public ia As New Imaging.ImageAttributes
    Public targrect As New Drawing.Rectangle
    Public tg As Graphics
    Public img As Bitmap
    Public Visible As Boolean = False
    ''' <summary>
    ''' Because Rectangle is a structure, these properties write into the targrect field in place
    ''' rather than into a copy.
    ''' </summary>
    Public Property targX() As Integer
      Get
        Return targrect.X
      End Get
      Set(ByVal Value As Integer)
        targrect.X = Value
      End Set
    End Property
    Public Property targY() As Integer
      Get
        Return targrect.Y
      End Get
      Set(ByVal Value As Integer)
        targrect.Y = Value
      End Set
    End Property
    Public Property targWidth() As Integer
      Get
        Return targrect.Width
      End Get
      Set(ByVal Value As Integer)
        targrect.Width = Value
      End Set
    End Property
    Public Property targHeight() As Integer
      Get
        Return targrect.Height
      End Get
      Set(ByVal Value As Integer)
        targrect.Height = Value
      End Set
    End Property
    ''' <summary>
    ''' The name first passes through procpath. The old graphics and bitmap are freed before
    ''' loading, so on a failed load the slot ends empty, with imageloaded 0 and a zero source size,
    ''' and the exception is swallowed. A Bitmap made from a file keeps that file open until it is
    ''' disposed.
    ''' </summary>
    Public Sub LoadBitmap(ByVal tfile As String)
      Try
        tfile = procpath(tfile)
        If Not tg Is Nothing Then tg.Dispose()
        If imageloaded = 1 Then
          img.Dispose()
        End If
        img = New Bitmap(tfile)
        tg = Graphics.FromImage(img)
      Catch ex As Exception
        imageloaded = 0
        srcW = 0
        srcH = 0
        Exit Sub
      End Try
      srcW = img.Width
      srcH = img.Height
      imageloaded = 1

    End Sub
    ''' <summary>
    ''' The resource name is the assembly's simple name, a dot, then tfile, so assembly Game and
    ''' file hero.png give Game.hero.png. A missing resource yields no stream, the Bitmap
    ''' constructor throws, and the catch leaves the slot unloaded.
    ''' </summary>
    Public Sub LoadBitmapResource(ByVal tresource As String, ByVal tfile As String)
      Try
        Dim astream As System.IO.Stream
        Dim asmname As String = System.Reflection.Assembly.Load(tresource).GetName().Name
        astream = System.Reflection.Assembly.Load(tresource).GetManifestResourceStream(asmname + "." + tfile)
        If Not tg Is Nothing Then tg.Dispose()
        If imageloaded = 1 Then
          img.Dispose()
        End If
        img = New Bitmap(astream)
        astream.Close()
        tg = Graphics.FromImage(img)
      Catch ex As Exception
        imageloaded = 0
        srcW = 0
        srcH = 0
        Exit Sub
      End Try
      srcW = img.Width
      srcH = img.Height
      imageloaded = 1

    End Sub


    ''' <summary>
    ''' Frees img when imageloaded is 1; the titem argument is not read.
    ''' </summary>
    Public Sub DisposeBitmap(ByVal titem As Integer)
      If imageloaded = 1 Then  ' check if image is loaded
        img.Dispose()
      End If
    End Sub

  End Class


  ''' <summary>
  ''' Counts one mouse-down, capped so a long run without polling cannot overflow, and records where
  ''' it happened.
  ''' </summary>
  Public Sub IncMouse(ByVal tx As Integer, ByVal ty As Integer)
    tMDownFlag = tMDownFlag + 1
    If tMDownFlag > 1000000 Then tMDownFlag = 1000000
    tMX = tx
    tMY = ty
  End Sub

  ''' <summary>
  ''' Position of the most recent mouse-down.
  ''' </summary>
  Public Property MX() As Integer
    Get
      Return tMX
    End Get
    Set(ByVal Value As Integer)
      tMX = Value
    End Set
  End Property
  Public Property MY() As Integer
    Get
      Return tMY
    End Get
    Set(ByVal Value As Integer)
      tMY = Value
    End Set
  End Property

  ''' <summary>
  ''' Latest pointer position from any mouse-down, move or up.
  ''' </summary>
  Public Property MMX() As Integer
    Get
      Return tMMX
    End Get
    Set(ByVal Value As Integer)
      tMMX = Value
    End Set
  End Property
  Public Property MMY() As Integer
    Get
      Return tMMY
    End Get
    Set(ByVal Value As Integer)
      tMMY = Value
    End Set
  End Property

  ''' <summary>
  ''' The getter reads and clears the count, so a second read in the same frame returns 0; read it
  ''' once and keep the value.
  ''' </summary>
  Public Property MDownFlag() As Integer
    Get
      Dim vl As Integer = tMDownFlag
      tMDownFlag = 0
      Return vl
    End Get
    Set(ByVal Value As Integer)
      tMDownFlag = Value
    End Set
  End Property
  ''' <summary>
  ''' Number of mouse-ups since the last read; reading resets it to 0.
  ''' </summary>
  Public Property MUpFlag() As Integer
    Get
      Dim vl As Integer = tMUpFlag
      tMUpFlag = 0
      Return vl
    End Get
    Set(ByVal Value As Integer)
      tMUpFlag = Value
    End Set
  End Property
  ''' <summary>
  ''' Number of moves and presses since the last read; reading resets it to 0.
  ''' </summary>
  Public Property MMoveFlag() As Integer
    Get
      Dim vl As Integer = tMMoveFlag
      tMMoveFlag = 0
      Return vl
    End Get
    Set(ByVal Value As Integer)
      tMMoveFlag = Value
    End Set
  End Property

  ''' <summary>
  ''' Sets a 240 by 268 white control to match bm, creates the brushes and pen in their default
  ''' colors, binds bmg to the canvas and fills it white.
  ''' </summary>
  Public Sub New()
    MyBase.New()
    Me.Location = New Point(0, 0)
    Me.Size = New System.Drawing.Size(240, 268)
    sizex = 240
    sizey = 268
    Me.BackColor = Drawing.Color.White
    tg = Me.CreateGraphics()
    ' Me.Font and curfont are separate Font objects; drawing and text measurement use curfont.
    Me.Font = New Drawing.Font("Courier New", 10.9!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
    curfont = New Drawing.Font("Courier New", 10.9!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
    BrushText = New Drawing.SolidBrush(Drawing.Color.Black)
    BGBrush = New Drawing.SolidBrush(Drawing.Color.White)
    penBrush = New Drawing.SolidBrush(Drawing.Color.Black)
    mFormBGColor = Drawing.Color.White
    mFormPenColor = Drawing.Color.Black
    mFormBrushColor = Drawing.Color.Black
    penRect = New Drawing.Pen(Drawing.Color.Black)
    bmg = Drawing.Graphics.FromImage(bm)
    bmg.FillRectangle(BGBrush, 0, 0, sizex, sizey)
  End Sub

  ''' <summary>
  ''' Restores auto-update, colors and text defaults and clears the canvas without invalidating it;
  ''' Reset replaces Me.Font but not curfont, so the font used for drawing text does not change.
  ''' </summary>
  Public Sub Reset()
    mAutoUpdate = 1
    BrushText.Color = Drawing.Color.Black
    BGBrush.Color = Drawing.Color.White
    penBrush.Color = Drawing.Color.Black
    mFormBGColor = Drawing.Color.White
    mFormPenColor = Drawing.Color.Black
    mFormBrushColor = Drawing.Color.Black
    penRect.Color = Drawing.Color.Black
    mFormTextColor = Drawing.Color.Black
    tWordWrap = False 'don't wrap text
    tMultiLine = True 'allow multuline text
    tAlign = HorizontalAlignment.Left 'left justify text
    tAlignL = Drawing.ContentAlignment.TopLeft 'left justify multiline text
    tScroll = ScrollBars.None 'no scroling for multiline text
    bmg.FillRectangle(BGBrush, 0, 0, sizex, sizey)
    Me.Font = New Drawing.Font("Courier New", 10.9!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
  End Sub

  ''' <summary>
  ''' Set to 1 to redraw after every call, or to any other value to batch drawing and show it with
  ''' BlitScreen.
  ''' </summary>
  Public Property UpdateAuto() As Integer
    Get
      Return mAutoUpdate
    End Get
    Set(ByVal Value As Integer)
      mAutoUpdate = Value
    End Set
  End Property

  ''' <summary>
  ''' Clears the whole canvas with the current background color.
  ''' </summary>
  Public Sub cls()
    bmg.FillRectangle(BGBrush, 0, 0, sizex, sizey)
    If mAutoUpdate = 1 Then Me.Invalidate()
  End Sub

  ''' <summary>
  ''' Copies the whole canvas to the screen at once; needed to show drawing when UpdateAuto is not
  ''' 1.
  ''' </summary>
  Public Sub BlitScreen()
    tg.DrawImage(bm, 0, 0)
  End Sub
  ''' <summary>
  ''' Copies one area of the canvas to the same place on the screen.
  ''' </summary>
  Public Sub BlitScreen(ByVal xpos As Integer, ByVal ypos As Integer, ByVal width As Integer, ByVal height As Integer)
    ' With xpos 10, ypos 20, width 50 and height 30, the canvas area from (10,20) to (60,50) is
    ' copied onto the same screen area.
    tg.DrawImage(bm, xpos, ypos, New Drawing.Rectangle(xpos, ypos, width, height), GraphicsUnit.Pixel)
  End Sub

  ''' <summary>
  ''' Each color property keeps its mirror field and its brush or pen in step; the new color affects
  ''' later drawing only, not pixels already on the canvas.
  ''' </summary>
  Public Property FormPenColor() As Drawing.Color
    Get
      Return mFormPenColor
    End Get
    Set(ByVal Value As Drawing.Color)
      mFormPenColor = Value
      penRect.Color = Value
    End Set
  End Property
  Public Property FormBrushColor() As Drawing.Color
    Get
      Return mFormBrushColor
    End Get
    Set(ByVal Value As Drawing.Color)
      mFormBrushColor = Value
      penBrush.Color = Value
    End Set
  End Property
  Public Property FormBGColor() As Drawing.Color
    Get
      Return mFormBGColor
    End Get
    Set(ByVal Value As Drawing.Color)
      mFormBGColor = Value
      BGBrush.Color = Value
    End Set
  End Property
  Public Property FormTextColor() As Drawing.Color
    Get
      Return mFormTextColor
    End Get
    Set(ByVal Value As Drawing.Color)
      mFormTextColor = Value
      BrushText.Color = Value
    End Set
  End Property

  ''' <summary>
  ''' Invalidate calls from the drawing methods end up here, and the canvas is copied whole through
  ''' tg at the origin.
  ''' </summary>
  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
    tg.DrawImage(bm, 0, 0)
  End Sub

  ''' <summary>
  ''' Outlines use penRect, which FormPenColor sets.
  ''' </summary>
  Public Sub Rectangle(ByVal xpos As Integer, ByVal ypos As Integer, ByVal twidth As Integer, ByVal theight As Integer)
    bmg.DrawRectangle(penRect, xpos, ypos, twidth, theight)
    If mAutoUpdate = 1 Then Me.Invalidate()
  End Sub
  ''' <summary>
  ''' Draws into image slot timg instead of the canvas; the other shape overloads that take timg
  ''' work the same way.
  ''' </summary>
  Public Sub Rectangle(ByVal timg As Integer, ByVal xpos As Integer, ByVal ypos As Integer, ByVal twidth As Integer, ByVal theight As Integer)
    ZeusImageArray(timg).tg.DrawRectangle(penRect, xpos, ypos, twidth, theight)
    If mAutoUpdate = 1 Then Me.Invalidate()
  End Sub
  ''' <summary>
  ''' Filled shapes use penBrush, which FormBrushColor sets.
  ''' </summary>
  Public Sub FillRectangle(ByVal xpos As Integer, ByVal ypos As Integer, ByVal twidth As Integer, ByVal theight As Integer)
    bmg.FillRectangle(penBrush, xpos, ypos, twidth, theight)
    If mAutoUpdate = 1 Then Me.Invalidate()
  End Sub
  Public Sub FillRectangle(ByVal timg As Integer, ByVal xpos As Integer, ByVal ypos As Integer, ByVal twidth As Integer, ByVal theight As Integer)
    ZeusImageArray(timg).tg.FillRectangle(penBrush, xpos, ypos, twidth, theight)
    If mAutoUpdate = 1 Then Me.Invalidate()
  End Sub
  Public Sub Line(ByVal xpos As Integer, ByVal ypos As Integer, ByVal xend As Integer, ByVal yend As Integer)
    bmg.DrawLine(penRect, xpos, ypos, xend, yend)
    If mAutoUpdate = 1 Then Me.Invalidate()
  End Sub
  Public Sub Line(ByVal timg As Integer, ByVal xpos As Integer, ByVal ypos As Integer, ByVal xend As Integer, ByVal yend As Integer)
    ZeusImageArray(timg).tg.DrawLine(penRect, xpos, ypos, xend, yend)
    If mAutoUpdate = 1 Then Me.Invalidate()
  End Sub
  Public Sub Ellipse(ByVal xpos As Integer, ByVal ypos As Integer, ByVal twidth As Integer, ByVal theight As Integer)
    bmg.DrawEllipse(penRect, xpos, ypos, twidth, theight)
    If mAutoUpdate = 1 Then Me.Invalidate()
  End Sub
  Public Sub Ellipse(ByVal timg As Integer, ByVal xpos As Integer, ByVal ypos As Integer, ByVal twidth As Integer, ByVal theight As Integer)
    ZeusImageArray(timg).tg.DrawEllipse(penRect, xpos, ypos, twidth, theight)
    If mAutoUpdate = 1 Then Me.Invalidate()
  End Sub
  Public Sub FillEllipse(ByVal xpos As Integer, ByVal ypos As Integer, ByVal twidth As Integer, ByVal theight As Integer)
    bmg.FillEllipse(penBrush, xpos, ypos, twidth, theight)
    If mAutoUpdate = 1 Then Me.Invalidate()
  End Sub
  Public Sub FillEllipse(ByVal timg As Integer, ByVal xpos As Integer, ByVal ypos As Integer, ByVal twidth As Integer, ByVal theight As Integer)
    ZeusImageArray(timg).tg.FillEllipse(penBrush, xpos, ypos, twidth, theight)
    If mAutoUpdate = 1 Then Me.Invalidate()
  End Sub

  ''' <summary>
  ''' Measures the text with trailing spaces counted and a 999999-pixel width so it never wraps,
  ''' fills a box one pixel larger with the background, then draws, so new text covers old pixels
  ''' beneath it. A measured 40.3 by 12.6 gives a fill of 41.3 by 13.6.
  ''' </summary>
  Public Sub DrawText(ByVal wintext As String, ByVal winxpos As Integer, ByVal winypos As Integer)
    Dim strformat As New Drawing.StringFormat
    Dim TsizF As New Drawing.SizeF
    strformat.FormatFlags = Drawing.StringFormatFlags.MeasureTrailingSpaces
    TsizF = bmg.MeasureString(wintext, curfont, 999999, strformat)
    bmg.FillRectangle(BGBrush, winxpos, winypos, TsizF.Width + 1, TsizF.Height + 1)
    bmg.DrawString(wintext, curfont, BrushText, winxpos, winypos)
    If mAutoUpdate = 1 Then Me.Invalidate()
  End Sub
  ''' <summary>
  ''' Fills the whole image in slot timg with one RGB color through a temporary brush that is freed
  ''' right after use.
  ''' </summary>
  Public Sub BitmapFill(ByVal timg As Integer, ByVal rc As Integer, ByVal gc As Integer, ByVal bc As Integer)
    Dim tbrush As Drawing.SolidBrush = New Drawing.SolidBrush(Drawing.Color.FromArgb(rc, gc, bc))
    ZeusImageArray(timg).tg.FillRectangle(tbrush, 0, 0, ZeusImageArray(timg).img.Width, ZeusImageArray(timg).img.Height)
    tbrush.Dispose()
    If mAutoUpdate = 1 Then Me.Invalidate()
  End Sub


  ''' <summary>
  ''' A timg of -1 saves the canvas, otherwise image slot timg is saved; ttype 0 to 5 selects BMP,
  ''' GIF, Icon, JPEG, TIFF or WMF and any other value writes nothing. Every exception is swallowed,
  ''' so a failed save gives no sign.
  ''' </summary>
  Public Sub SaveBitMap(ByVal timg As Integer, ByVal tfil As String, ByVal ttype As Integer)
    Try
      Select Case ttype
        Case 0
          If timg = -1 Then
            bm.Save(tfil, ImageFormat.Bmp)
          Else
            ZeusImageArray(timg).img.Save(tfil, ImageFormat.Bmp)
          End If
        Case 1
          If timg = -1 Then
            bm.Save(tfil, ImageFormat.Gif)
          Else
            ZeusImageArray(timg).img.Save(tfil, ImageFormat.Gif)
          End If
        Case 2
          If timg = -1 Then
            bm.Save(tfil, ImageFormat.Icon)
          Else
            ZeusImageArray(timg).img.Save(tfil, ImageFormat.Icon)
          End If
        Case 3
          If timg = -1 Then
            bm.Save(tfil, ImageFormat.Jpeg)
          Else
            ZeusImageArray(timg).img.Save(tfil, ImageFormat.Jpeg)
          End If
        Case 4
          If timg = -1 Then
            bm.Save(tfil, ImageFormat.Tiff)
          Else
            ZeusImageArray(timg).img.Save(tfil, ImageFormat.Tiff)
          End If
        Case 5
          If timg = -1 Then
            bm.Save(tfil, ImageFormat.Wmf)
          Else
            ZeusImageArray(timg).img.Save(tfil, ImageFormat.Wmf)
          End If
      End Select
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Counts trailing spaces like DrawText; CInt rounds to the nearest whole number, so a width of
  ''' 40.6 returns 41.
  ''' </summary>
  Public Function GetTextWidth(ByVal ttstr As String) As Integer
    Dim strformat As New Drawing.StringFormat
    strformat.FormatFlags = Drawing.StringFormatFlags.MeasureTrailingSpaces
    Return CInt(bmg.MeasureString(ttstr, curfont, 999999, strformat).Width)
  End Function

  ''' <summary>
  ''' Measured with the default string format, so trailing spaces are not counted here as they are
  ''' in GetTextWidth.
  ''' </summary>
  Public Function GetTextHeight(ByVal ttstr As String) As Integer
    Return CInt(bmg.MeasureString(ttstr, curfont).Height)
  End Function

  ''' <summary>
  ''' Unlike DrawText, no background box is drawn, so existing pixels show around the glyphs.
  ''' </summary>
  Public Sub DrawText2(ByVal timg As Integer, ByVal wintext As String, ByVal winxpos As Integer, ByVal winypos As Integer)
    ZeusImageArray(timg).tg.DrawString(wintext, curfont, BrushText, winxpos, winypos)
    If mAutoUpdate = 1 Then Me.Invalidate()
  End Sub

  Public Sub DrawText2(ByVal wintext As String, ByVal winxpos As Integer, ByVal winypos As Integer)
    bmg.DrawString(wintext, curfont, BrushText, winxpos, winypos)
    If mAutoUpdate = 1 Then Me.Invalidate()
  End Sub

  ''' <summary>
  ''' A single call creates, moves, resizes, retitles, shows or hides label myitem. A myheight of
  ''' -20 hides and -21 shows, then returns; -1 for top, left or width keeps the current value; a
  ''' myheight of 0 or more sets the height; -3 appends the text; Chr(0) as text leaves the text
  ''' alone. ZeusAddLabel(2, -1, 50, -1, -1, "Hi") creates label 2 if needed, sets its top to 50 and
  ''' its text to Hi.
  ''' </summary>
  Public Sub ZeusAddLabel(ByVal myitem As Integer, ByVal myleft As Integer, ByVal mytop As Integer, ByVal mywidth As Integer, ByVal myheight As Integer, ByVal mytext As String)
    If myitem < 0 Then Exit Sub
    If myitem >= ZeusLabelArray.Length Then
      ReDim Preserve ZeusLabelArray(myitem + 10)
      ReDim Preserve ZeusLabels(myitem + 10)
    End If
    If ZeusLabels(myitem) = 0 Then
      ZeusLabels(myitem) = 1
      ZeusLabelArray(myitem) = New Label
      ZeusLabelArray(myitem).Visible = False
      Me.Controls.Add(ZeusLabelArray(myitem))
      ZeusLabelArray(myitem).BringToFront()
      ' A new label takes its font and colors from Engine.ZWinForm, not from this instance's
      ' fields.
      ZeusLabelArray(myitem).Font = Engine.ZWinForm.curfont
      ZeusLabelArray(myitem).BackColor = Engine.ZWinForm.FormBGColor
      ZeusLabelArray(myitem).ForeColor = Engine.ZWinForm.FormTextColor


      ' default alignment
      ZeusLabelArray(myitem).TextAlign = tAlignL
      ZeusLabelArray(myitem).Visible = True
    End If
    ' The show and hide codes are checked before any layout change, so those calls change nothing
    ' else.
    If myheight = -20 Then
      ZeusLabelArray(myitem).Visible = False
      Exit Sub
    End If
    If myheight = -21 Then
      ZeusLabelArray(myitem).Visible = True
      Exit Sub
    End If
    If mytop <> -1 Then
      ZeusLabelArray(myitem).Top = mytop
    End If
    If myleft <> -1 Then
      ZeusLabelArray(myitem).Left = myleft
    End If
    If mywidth <> -1 Then
      ZeusLabelArray(myitem).Width = mywidth
    End If
    If myheight > -1 Then
      ZeusLabelArray(myitem).Height = myheight
    End If
    If myheight = -3 Then
      If mytext <> Chr(0) Then
        ZeusLabelArray(myitem).Text = ZeusLabelArray(myitem).Text + mytext
      End If
    Else
      If mytext <> Chr(0) Then
        ZeusLabelArray(myitem).Text = mytext
      End If

    End If
  End Sub
  ''' <summary>
  ''' Same pattern as ZeusAddLabel, with more myheight codes: -10 disables, -11 enables, -20 hides,
  ''' -21 shows and -31 focuses, each returning at once; -2 puts the text in place of the current
  ''' selection at the caret and -3 appends it.
  ''' </summary>
  Public Sub ZeusAddTextBox(ByVal myitem As Integer, ByVal myleft As Integer, ByVal mytop As Integer, ByVal mywidth As Integer, ByVal myheight As Integer, ByVal mytext As String)
    If myitem < 0 Then Exit Sub
    If myitem >= ZeusTextBoxArray.Length Then
      ReDim Preserve ZeusTextBoxArray(myitem + 10)
      ReDim Preserve ZeusTextBoxes(myitem + 10)
    End If
    If ZeusTextBoxes(myitem) = 0 Then
      ZeusTextBoxes(myitem) = 1
      ZeusTextBoxArray(myitem) = New TextBox
      ZeusTextBoxArray(myitem).Visible = False
      Me.Controls.Add(ZeusTextBoxArray(myitem))
      ZeusTextBoxArray(myitem).BringToFront()
      ZeusTextBoxArray(myitem).Font = Engine.ZWinForm.curfont
      ZeusTextBoxArray(myitem).BackColor = Engine.ZWinForm.FormBGColor
      ZeusTextBoxArray(myitem).ForeColor = Engine.ZWinForm.FormTextColor
      ' The multiline, wrap, scroll and alignment settings are copied only when the box is
      ' created.
      ZeusTextBoxArray(myitem).Multiline = tMultiLine
      ZeusTextBoxArray(myitem).WordWrap = tWordWrap
      ZeusTextBoxArray(myitem).ScrollBars = tScroll
      ZeusTextBoxArray(myitem).TextAlign = tAlign
      ZeusTextBoxArray(myitem).Visible = True
    End If
    If myheight = -10 Then
      ZeusTextBoxArray(myitem).Enabled = False
      Exit Sub
    End If
    If myheight = -11 Then
      ZeusTextBoxArray(myitem).Enabled = True
      Exit Sub
    End If
    If myheight = -20 Then
      ZeusTextBoxArray(myitem).Visible = False
      Exit Sub
    End If
    If myheight = -21 Then
      ZeusTextBoxArray(myitem).Visible = True
      Exit Sub
    End If
    If myheight = -31 Then
      ZeusTextBoxArray(myitem).Focus()
      Exit Sub
    End If
    If mytop <> -1 Then
      ZeusTextBoxArray(myitem).Top = mytop
    End If
    If myleft <> -1 Then
      ZeusTextBoxArray(myitem).Left = myleft
    End If
    If mywidth <> -1 Then
      ZeusTextBoxArray(myitem).Width = mywidth
    End If
    If myheight > -1 Then
      ZeusTextBoxArray(myitem).Height = myheight
    End If

    ' Any other myheight, including -1 and plain heights, replaces the whole text unless the text
    ' is Chr(0).
    If myheight = -2 Or myheight = -3 Then
      If mytext <> Chr(0) Then
        If myheight = -2 Then
          ZeusTextBoxArray(myitem).SelectedText = mytext
        Else
          ZeusTextBoxArray(myitem).Text = ZeusTextBoxArray(myitem).Text + mytext
        End If
      End If
    Else
      If mytext <> Chr(0) Then
        ZeusTextBoxArray(myitem).Text = mytext
      End If
    End If
  End Sub
  ''' <summary>
  ''' Same command codes as ZeusAddTextBox, but with no append mode: the text is always replaced
  ''' unless it is Chr(0).
  ''' </summary>
  Public Sub ZeusAddButton(ByVal myitem As Integer, ByVal myleft As Integer, ByVal mytop As Integer, ByVal mywidth As Integer, ByVal myheight As Integer, ByVal mytext As String)
    If myitem < 0 Then Exit Sub
    If myitem >= ZeusButtonArray.Length Then
      ReDim Preserve ZeusButtonArray(myitem + 10)
      ReDim Preserve ZeusButtons(myitem + 10)

    End If
    If ZeusButtons(myitem) = 0 Then
      ZeusButtons(myitem) = 1
      ZeusButtonArray(myitem) = New ZeusButton
      ZeusButtonArray(myitem).Visible = False
      Me.Controls.Add(ZeusButtonArray(myitem))
      ZeusButtonArray(myitem).BringToFront()
      ' The font comes from this instance's curfont, while the colors come from Engine.ZWinForm.
      ZeusButtonArray(myitem).Font = curfont
      ZeusButtonArray(myitem).BackColor = Engine.ZWinForm.FormBGColor
      ZeusButtonArray(myitem).ForeColor = Engine.ZWinForm.FormTextColor
      ZeusButtonArray(myitem).Visible = True
    End If
    If myheight = -10 Then
      ZeusButtonArray(myitem).Enabled = False
      Exit Sub
    End If
    If myheight = -11 Then
      ZeusButtonArray(myitem).Enabled = True
      Exit Sub
    End If
    If myheight = -20 Then
      ZeusButtonArray(myitem).Visible = False
      Exit Sub
    End If
    If myheight = -21 Then
      ZeusButtonArray(myitem).Visible = True
      Exit Sub
    End If
    If myheight = -31 Then
      ZeusButtonArray(myitem).Focus()
      Exit Sub
    End If
    If mytop <> -1 Then
      ZeusButtonArray(myitem).Top = mytop
    End If
    If myleft <> -1 Then
      ZeusButtonArray(myitem).Left = myleft
    End If
    If mywidth <> -1 Then
      ZeusButtonArray(myitem).Width = mywidth
    End If
    If myheight > -1 Then
      ZeusButtonArray(myitem).Height = myheight
    End If
    If mytext <> Chr(0) Then
      ZeusButtonArray(myitem).Text = mytext
    End If
  End Sub


  ''' <summary>
  ''' A press records its position, counts as a mouse-down and also counts as movement, so pollers
  ''' see the press point in MMX and MMY as well.
  ''' </summary>
  Private Sub ZeusWindow_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
    IncMouse(e.X, e.Y)
    tMMX = e.X
    tMMY = e.Y
    tMMoveFlag = tMMoveFlag + 1
    If tMMoveFlag > 1000000 Then tMMoveFlag = 1000000
  End Sub

  ''' <summary>
  ''' Every move event raises the counter, so one read can cover many moves while MMX and MMY hold
  ''' only the last position.
  ''' </summary>
  Private Sub ZeusWindow_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
    tMMX = e.X
    tMMY = e.Y
    tMMoveFlag = tMMoveFlag + 1
    If tMMoveFlag > 1000000 Then tMMoveFlag = 1000000
  End Sub

  ''' <summary>
  ''' A release updates the current position and counts an up event, capped like the other counters.
  ''' </summary>
  Private Sub ZeusWindow_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
    tMMX = e.X
    tMMY = e.Y
    tMUpFlag = tMUpFlag + 1
    If tMUpFlag > 1000000 Then tMUpFlag = 1000000
  End Sub



End Class
