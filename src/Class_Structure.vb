Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>
''' Builds one irregular stone outline and renders it. Calculate_Points fills myEPoints and
''' mySPoints, sets minx, miny, maxx, maxy and the myswidth/mysheight bounding size, then shifts
''' every point so the box starts at zero. Create_Structure reads those lists and sizes to draw the
''' filled shape, the structure layers, the light and shadow bands and the drop edge into mystruct.
''' Create_Structure therefore has to run after Calculate_Points, and both read the same
''' per-instance settings set by the constructors and properties.
''' </summary>
Public Class Class_Structure
    ''' <summary>
    ''' Final rendered image. Create_Structure replaces it on every call with a new bitmap of
    ''' (myswidth + myssw) by (mysheight + myssw) pixels.
    ''' </summary>
    Private mystruct As WriteableBitmap
    ''' <summary>
    ''' Index 0 is the centre. Indices 1 to 8 are two points per corner, clockwise from the
    ''' top-left: 1 and 2 on the top side, 3 and 4 on the right, 5 and 6 on the bottom, 7 and 8 on
    ''' the left. Index 0 keeps the list numbering equal to the corner numbers used everywhere else.
    ''' </summary>
    Private myEPoints As List(Of EPoint)
    ''' <summary>
    ''' Edge points between the corner points, stored in this order: top (left to right), right (top
    ''' to bottom), bottom (right to left), left (bottom to top). Create_Structure walks this list
    ''' by index and by PSide, so it depends on that order and on each side's points being
    ''' contiguous.
    ''' </summary>
    Private mySPoints As List(Of EPoint)
    Private mysw As Double
    Private mysh As Double
    Private myvo As Double
    Private myvi As Double
    Private myxoff As Double
    Private myyoff As Double
    Private mylcw As Double
    Private myscw As Double
    Private myssw As Double
    ''' <summary>
    ''' Bounding size in pixels, set by Calculate_Points. Every texture crop in Create_Structure is
    ''' this size, and the output bitmap adds myssw to it.
    ''' </summary>
    Private myswidth As Short
    Private mysheight As Short
    ''' <summary>
    ''' Number of edge points per top/bottom side and per left/right side. Calculate_Points divides
    ''' the usable width and height by them to get the point spacing. Create_Structure reads exactly
    ''' mycnthr top, mycntvr right, mycnthr bottom and mycntvr left points from mySPoints, so the
    ''' generated lists must match these counts.
    ''' </summary>
    Private mycnthr As Short
    Private mycntvr As Short
    Private myscale As Short
    Private myrl As Short
    ''' <summary>
    ''' Running extremes of the edge points, stored as Short, so each coordinate is rounded to a
    ''' whole pixel. Calculate_Points only lowers minx/miny and raises maxx/maxy and never resets
    ''' them first, so each call starts from the values left by the previous one.
    ''' </summary>
    Private minx As Short
    Private maxx As Short
    Private miny As Short
    Private maxy As Short
    Private myloops As Short
    ''' <summary>
    ''' iframe is the inner frame: its edges (lfull, and lfull plus its width or height) limit how
    ''' far inward points may drift. oframe's width and height cap how far outward they may go.
    ''' </summary>
    Private iframe As Size
    Private oframe As Size
    Private mytex As WriteableBitmap
    Private myelimit As Boolean
    Private myusecol As Boolean
    Private myusewvar As Boolean
    Private myusehvar As Boolean
    ''' <summary>
    ''' vfx scales the variation amplitude va into Pixvar, the largest step by which one edge point
    ''' may differ from its neighbour. vrfx is the share of the point spacing used as along-edge
    ''' jitter.
    ''' </summary>
    Private vfx As Double = 0.25
    Private vrfx As Double = 0.5
    Private myrule As VarRule = VarRule.FullRandomVariationLimited
    Private myuse As VarUse = VarUse.OnlyOuterVar
    Private mydrawpoints As Boolean = False
    Private myshadow As WriteableBitmap
    Private mylight As WriteableBitmap
    Private myshadwidth As Double = 0.25
    Private mylightwidth As Double = 0.25
    ''' <summary>
    ''' These densities become brush opacities: mysdens for the shadow band and the drop edge,
    ''' myldens for the light band, mystdens for the structure layers. Each loop pass divides the
    ''' first two by myloops.
    ''' </summary>
    Private mysdens As Double = 0.3
    Private myldens As Double = 0.2
    Private mystdens As Double = 0.3
    ''' <summary>
    ''' Parses the colour string for the debug backdrop in Create_Structure.
    ''' </summary>
    Private ccon As New ColorConverter
    Private mycolor As Color
    ''' <summary>
    ''' Overlay textures drawn over the base fill. The first entry is drawn most opaque, and each
    ''' following one is weaker.
    ''' </summary>
    Private mystructs As New List(Of WriteableBitmap)
    Private myhvar As Double = 0.25
    Private mywvar As Double = 0.45

    ''' <summary>
    ''' Chooses the band in which edge points may wander. Calculate_Points sets the amplitude va to
    ''' outer plus inner variance for FullVar, inner only for OnlyInnerVar, and outer only for
    ''' OnlyOuterVar. OnlyOuterVar also moves the inner limit out by the inner variance. For
    ''' OnlyEdges and OnlyEdgesNoRandom neither va nor that offset is assigned, so both stay 0.
    ''' </summary>
    Public Enum VarUse As Byte
        OnlyOuterVar = 0
        OnlyInnerVar = 1
        FullVar = 2
        OnlyEdges = 3
        OnlyEdgesNoRandom = 4
    End Enum
    ''' <summary>
    ''' Sets how each middle edge point follows the previous one. FullRandomVariationLimited takes a
    ''' random step of up to Pixvar in either direction. FullRandomVariationUnLimited ignores the
    ''' neighbour and places the point anywhere in the band. The Homogen rules push outward over the
    ''' first half of a side and back inward over the second, giving a bulge. Their steps are up to
    ''' Pixvar (Limited) or va divided by a quarter of mycnthr (UnLimited).
    ''' </summary>
    Public Enum VarRule As Byte
        HomogenIncreasDeacreaseLimited = 0
        HomogenIncreasDeacreaseUnLimited = 1
        FullRandomVariationLimited = 2
        FullRandomVariationUnLimited = 3
    End Enum
    ''' <summary>
    ''' Defaults: a nominal 23 by 7 box at scale 3 with no base texture, and both edge counts at -1.
    ''' The shadow, light and one structure bitmap are decoded from relative Resources paths with
    ''' OnLoad caching, so each file is read in full while the constructor runs.
    ''' </summary>
    Public Sub New()
        mysw = 23
        mysh = 7
        myscale = 3
        mytex = Nothing
        myvo = 0.03
        myvi = 0.03
        mycnthr = -1
        mycntvr = -1
        myrl = 0
        myloops = 1
        myelimit = True
        myshadow = New WriteableBitmap(New PngBitmapDecoder(New Uri("Resources/Shadow.png", UriKind.Relative), BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad).Frames(0))
        mylight = New WriteableBitmap(New PngBitmapDecoder(New Uri("Resources/Light.png", UriKind.Relative), BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad).Frames(0))
        mystructs.Add(New WriteableBitmap(New PngBitmapDecoder(New Uri("Resources\Structure_11.png", UriKind.Relative), BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad).Frames(0)))
    End Sub
    ''' <summary>
    ''' Loads resources the same way as the default constructor, and the edge counts also start at
    ''' -1. ContourWidth is a percentage and is stored divided by 100 as both the light and the
    ''' shadow width, so 2.5 becomes 0.025.
    ''' </summary>
    Public Sub New(ByVal Structwidth As Double, ByVal StructHeight As Double, ByVal Scale As Short, ByVal Texture As WriteableBitmap, Optional ByVal OuterVariance As Double = 0.03, Optional ByVal InnerVariance As Double = 0.03, Optional ByVal RunLength As Short = 0, Optional ByVal ELimit As Boolean = True, Optional ByVal VariationRange As VarUse = VarUse.OnlyOuterVar, Optional ByVal VariationRule As VarRule = VarRule.FullRandomVariationLimited, Optional ByVal VariationFactor As Double = 0.25, Optional ByVal VariationRangeFactor As Double = 0.5, Optional ByVal DensityLight As Double = 0.25, Optional ByVal DensityShadow As Double = 0.25, Optional ByVal DensityStructure As Double = 0.25, Optional ByVal ContourWidth As Double = 2.5, Optional ByVal DrawPoints As Boolean = False, Optional ByVal Loops As Short = 1)
        mysw = Structwidth
        mysh = StructHeight
        myscale = Scale
        mytex = Texture
        myvo = OuterVariance
        myvi = InnerVariance
        mycnthr = -1
        mycntvr = -1
        myrule = VariationRule
        myuse = VariationRange
        myrl = RunLength
        myelimit = ELimit
        vfx = VariationFactor
        vrfx = VariationRangeFactor
        myldens = DensityLight
        mysdens = DensityShadow
        mystdens = DensityStructure
        mylightwidth = ContourWidth / 100
        myshadwidth = ContourWidth / 100
        mydrawpoints = DrawPoints
        myloops = Loops
        myshadow = New WriteableBitmap(New PngBitmapDecoder(New Uri("Resources\Shadow.png", UriKind.Relative), BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad).Frames(0))
        mylight = New WriteableBitmap(New PngBitmapDecoder(New Uri("Resources\Light.png", UriKind.Relative), BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad).Frames(0))
        mystructs.Add(New WriteableBitmap(New PngBitmapDecoder(New Uri("Resources\Structure_11.png", UriKind.Relative), BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad).Frames(0)))
    End Sub
    ''' <summary>
    ''' Swaps in a new empty list instead of clearing the old one. A list obtained earlier from
    ''' Structures keeps its entries and no longer affects rendering. With no layers,
    ''' Create_Structure draws only the base fill and the bands.
    ''' </summary>
    Public Sub ClearStructures()
        mystructs = New List(Of WriteableBitmap)
    End Sub
    ''' <summary>
    ''' The newest layer goes to the front, where Create_Structure gives it the highest opacity. New
    ''' Uri(String) without a UriKind accepts only absolute URIs, so structpath must be an absolute
    ''' path or URI.
    ''' </summary>
    Public Sub AddStructure(ByVal structpath As String)
        mystructs.Insert(0, New WriteableBitmap(New PngBitmapDecoder(New Uri(structpath), BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad).Frames(0)))
        ' Keeps at most three layers by dropping the oldest when a fourth arrives. The check is
        ' for exactly 4, so a longer list assigned through Structures is not trimmed here.
        If mystructs.Count = 4 Then
            mystructs.RemoveAt(3)
        End If
    End Sub
    ''' <summary>
    ''' Later layers move forward and so become more opaque, because opacity depends on position. An
    ''' index outside the list throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Sub RemoveStructure(ByVal index As Short)
        mystructs.RemoveAt(index)
    End Sub
    ''' <summary>
    ''' Returns the list itself, not a copy, so additions or removals by the caller change what
    ''' Create_Structure draws.
    ''' </summary>
    Public Property Structures() As List(Of WriteableBitmap)
        Get
            Return mystructs
        End Get
        Set(ByVal value As List(Of WriteableBitmap))
            mystructs = value
        End Set
    End Property
    Default Public Property StructureTexture(ByVal index As Short) As WriteableBitmap
        Get
            Return mystructs(index)
        End Get
        Set(ByVal value As WriteableBitmap)
            mystructs(index) = value
        End Set
    End Property
    Public Property Texture() As WriteableBitmap
        Get
            Return mytex
        End Get
        Set(ByVal value As WriteableBitmap)
            mytex = value
        End Set
    End Property
    ''' <summary>
    ''' UseColor takes effect only when StrucureColor holds a non-default colour. Otherwise
    ''' Create_Structure falls back to the texture.
    ''' </summary>
    Public Property UseColor() As Boolean
        Get
            Return myusecol
        End Get
        Set(ByVal value As Boolean)
            myusecol = value
        End Set
    End Property
    Public Property StrucureColor() As Color
        Get
            Return mycolor
        End Get
        Set(ByVal value As Color)
            mycolor = value
        End Set
    End Property
    Public Property UseWidthVariation() As Boolean
        Get
            Return myusewvar
        End Get
        Set(ByVal value As Boolean)
            myusewvar = value
        End Set
    End Property
    Public Property UseHeightVariation() As Boolean
        Get
            Return myusehvar
        End Get
        Set(ByVal value As Boolean)
            myusehvar = value
        End Set
    End Property
    ''' <summary>
    ''' Draws one stone and returns it. The box is the nominal size times myscale in pixels, each
    ''' side shortened by a random share of up to mywvar or myhvar when its variation is on. The
    ''' variances and band widths are shares of the shorter side, so 0.03 of a 21-pixel side is
    ''' 0.63, and each side gets one edge point per nominal unit.
    ''' </summary>
    Public Function GetStructure() As WriteableBitmap
        Dim rand As New Random
        Dim lw As Double = mysw * myscale
        Dim lh As Double = mysh * myscale
        Dim lmin As Double
        Dim lopv As Double
        Dim lipv As Double

        If myusewvar Then
            lw -= lw * rand.NextDouble * mywvar
        End If
        If myusehvar Then
            lh -= lh * rand.NextDouble * myhvar
        End If
        lmin = Math.Min(lw, lh)
        lopv = myvo * lmin
        lipv = myvi * lmin

        mylcw = mylightwidth * lmin
        myscw = myshadwidth * lmin
        myssw = myscw
        mycnthr = lw / myscale
        mycntvr = lh / myscale
        ' Calculate_Points walks each side from 2 * OPixVariance to the outer frame less that, a
        ' range as long as its usable width and height.
        oframe = New Size(lw + 2 * lopv, lh + 2 * lopv)
        iframe = New Size(lw - 2 * lipv, lh - 2 * lipv)

        Calculate_Points(lw, lh, lopv, lipv)
        Create_Structure()
        Return mystruct
    End Function
    ''' <summary>
    ''' Builds the outline inside an outer band OPixVariance wide around a StructWidth by
    ''' StructHeight box. It places the centre and eight corner points and nudges each corner pair
    ''' inward. It then walks the four sides clockwise, creating edge points whose positions follow
    ''' myuse and myrule, clamped between the inner and outer frames. Finally it records the
    ''' bounding size and shifts all points so the box's top-left sits at zero.
    ''' </summary>
    Private Sub Calculate_Points(ByVal StructWidth As Double, ByVal Structheight As Double, ByVal OPixVariance As Double, ByVal IPixVariance As Double)
        Dim lr As Short
        Dim va As Double
        Dim Pixvar As Double
        Dim spntx As Double
        Dim ldir As Short
        Dim lsside As EPoint
        Dim lsvar As Double
        Dim lev As Double = IPixVariance
        Dim tpnt As EPoint
        Dim lvx As Double
        Dim lvy As Double
        Dim l1y As Double = OPixVariance
        Dim rand As Random
        Dim xd As Double
        Dim cvar As Double
        Dim lvar As Double
        ' lfull is the full band depth, which is also where the inner frame starts (sy1, sx1).
        Dim lfull As Double = l1y + lev
        Dim seqx As Double
        Dim seqy As Double
        Dim trail As Double
        Dim oeex As Double
        ' l2x..l2y and l3x..l3y are the ranges along which the horizontal and vertical sides are
        ' walked, leaving 2 * l1y at each end for the corners.
        Dim l3x As Double = 2 * l1y
        Dim l3y As Double = oframe.Height - 2 * l1y
        Dim sy1 As Double = lfull
        Dim ey1 As Double = sy1 + iframe.Height
        Dim l2x As Double = 2 * l1y
        Dim l2y As Double = oframe.Width - 2 * l1y
        Dim sx1 As Double = lfull
        Dim ex1 As Double = lfull + iframe.Width
        Dim lseg As EPoint
        Dim vPoints As New List(Of Double)

        Dim w As Double
        Dim h As Double
        ' Usable side lengths after removing the corner margins. For example, StructWidth 100 with
        ' OPixVariance 4 gives w = 92.
        w = (StructWidth - 2 * l1y)
        h = (Structheight - 2 * l1y)

        ' Spacing between edge points: with w = 92 and mycnthr = 8, each step is 11.5 pixels.
        seqx = w / mycnthr
        seqy = h / mycntvr

        ' Along-edge jitter range: with vrfx 0.5 and seqx 11.5, lvx is 5.75.
        lvx = seqx * vrfx
        lvy = seqy * vrfx

        rand = New Random

        ' Corner points sit a quarter of l1y outward from the band edge: top and left at 0.75 *
        ' l1y, right and bottom at the far side plus 1.25 * l1y.
        spntx = 0.25
        lsside = Nothing

        ' va is how far points may wander, and oeex moves the inner limit outward. With
        ' OnlyOuterVar the top limit sy1 - oeex equals l1y, the nominal edge, so points stay in
        ' the outer band.
        Select Case myuse
            Case VarUse.FullVar
                va = lfull
                oeex = 0
            Case VarUse.OnlyInnerVar
                va = lev
                oeex = 0
            Case VarUse.OnlyOuterVar
                va = l1y
                oeex = lev
        End Select

        myEPoints = New List(Of EPoint)

        ' Centre of the box, offset by l1y because all coordinates leave room for the outer band
        ' on the left and top.
        myEPoints.Add(New EPoint(StructWidth / 2 + l1y, Structheight / 2 + l1y, EPoint.Side.Center))
        vPoints.Add(0)

        ' Each corner point is pulled along its side by a random cvar in [0, l1y). vPoints keeps
        ' each inset at the same index as its point, with vPoints(0) as the centre's placeholder,
        ' for the nudge step below.
        For lc As Short = 1 To 8
            cvar = rand.NextDouble * l1y
            vPoints.Add(cvar)
            Select Case lc
                Case 1
                    ' Example: with l1y = 4 and cvar = 1.5, point 1 lands at (5.5, 3), which is
                    ' 1.5 along the top side and 0.75 * l1y down.
                    myEPoints.Add(New EPoint(l1y + cvar, l1y * (1 - spntx), EPoint.Side.Top, lc, True))
                Case 2
                    myEPoints.Add(New EPoint(StructWidth + l1y - cvar, l1y * (1 - spntx), EPoint.Side.Top, lc, True))
                Case 3
                    myEPoints.Add(New EPoint(StructWidth + l1y * (1 + spntx), l1y + cvar, EPoint.Side.Right, lc, True))
                Case 4
                    myEPoints.Add(New EPoint(StructWidth + l1y * (1 + spntx), Structheight + l1y - cvar, EPoint.Side.Right, lc, True))
                Case 5
                    myEPoints.Add(New EPoint(StructWidth + l1y - cvar, Structheight + l1y * (1 + spntx), EPoint.Side.Bottom, lc, True))
                Case 6
                    myEPoints.Add(New EPoint(l1y + cvar, Structheight + l1y * (1 + spntx), EPoint.Side.Bottom, lc, True))
                Case 7
                    myEPoints.Add(New EPoint(l1y * (1 - spntx), Structheight + l1y - cvar, EPoint.Side.Left, lc, True))
                Case 8
                    myEPoints.Add(New EPoint(l1y * (1 - spntx), l1y + cvar, EPoint.Side.Left, lc, True))
            End Select

        Next
        ' At each corner, the two points beside it move inward by a random amount up to lev,
        ' capped at the smaller of their two insets. For example, insets 2 and 3 with lev 4 and a
        ' draw of 0.9 give min(3.6, 2) = 2.
        lvar = Math.Min(vPoints(8), vPoints(1))
        cvar = Math.Min(rand.NextDouble * lev, lvar)
        tpnt = myEPoints(8)
        tpnt.X += cvar
        cvar = Math.Min(rand.NextDouble * lev, lvar)
        tpnt = myEPoints(1)
        tpnt.Y += cvar

        lvar = Math.Min(vPoints(2), vPoints(3))
        cvar = Math.Min(rand.NextDouble * lev, lvar)
        tpnt = myEPoints(2)
        tpnt.Y = tpnt.Y + cvar
        cvar = Math.Min(rand.NextDouble * lev, lvar)
        tpnt = myEPoints(3)
        tpnt.X -= cvar

        lvar = Math.Min(vPoints(4), vPoints(5))
        cvar = Math.Min(rand.NextDouble * lev, lvar)
        tpnt = myEPoints(4)
        tpnt.X -= cvar
        cvar = Math.Min(rand.NextDouble * lev, lvar)
        tpnt = myEPoints(5)
        tpnt.Y -= cvar

        lvar = Math.Min(vPoints(6), vPoints(7))
        cvar = Math.Min(rand.NextDouble * lev, lvar)
        tpnt = myEPoints(6)
        tpnt.Y -= cvar
        cvar = Math.Min(rand.NextDouble * lev, lvar)
        tpnt = myEPoints(7)
        tpnt.X += cvar

        mySPoints = New List(Of EPoint)

        ' Pixvar is the largest step between neighbouring points: va 4 with vfx 0.25 gives 1
        ' pixel.
        Pixvar = va * vfx
        ' The first station is offset by (1 - vrfx / 2) of the jitter range. With vrfx 0.5 and lvx
        ' 5.75 it starts 4.31 past l2x, and each point then adds a further random 0 to lvx.
        trail = l2x + (1 - vrfx / 2) * lvx
        xd = -1
        ldir = 1

        ' Top side, left to right: one point per station until the station reaches l2y.
        Do While trail < l2y
            lr += 1
            lseg = New EPoint(0, 0, EPoint.Side.Top, lr, False)
            lseg.X = trail + rand.NextDouble * lvx
            ' The first point starts above corner 1, by up to half of l1y, and seeds lsside for
            ' every later step. lsside is Nothing until then, so this branch must run first.
            If xd = -1 Then
                lsvar = rand.NextDouble * (l1y / 2)
                lseg.Y = myEPoints(1).Y - lsvar
                xd = 0
            ElseIf trail + seqx >= l2y Then
                lsvar = rand.NextDouble * (l1y / 2)
                lseg.Y = myEPoints(2).Y - lsvar
                If lsside.Y > lseg.Y Then
                    If rand.NextDouble > 0.5 Then
                        ldir = 1
                    Else
                        ldir = -1
                    End If
                    lseg.Y = lsside.Y + rand.NextDouble * Pixvar * ldir
                End If
            Else
                If rand.NextDouble > 0.5 Then
                    ldir = 1
                Else
                    ldir = -1
                End If
                Select Case myrule
                    Case VarRule.FullRandomVariationLimited
                        ' Random walk: with Pixvar 1, each point lies within 1 pixel above or
                        ' below the previous one.
                        lsvar = rand.NextDouble * Pixvar * ldir
                        lseg.Y = lsside.Y + lsvar
                    Case VarRule.FullRandomVariationUnLimited
                        ' Ignores the previous point and draws anywhere from the inner limit
                        ' outward by up to va.
                        lseg.Y = sy1 - oeex - rand.NextDouble * va
                    Case VarRule.HomogenIncreasDeacreaseLimited
                        ' Stations before the middle of the side get ldir 1, so the subtraction
                        ' moves them up and outward; later stations get -1 and move back in, which
                        ' forms a bulge.
                        If trail <= (l2y - l2x) / 2 + l2x Then
                            ldir = 1
                        Else
                            ldir = -1
                        End If
                        lsvar = rand.NextDouble * Pixvar * ldir
                        lseg.Y = lsside.Y - lsvar
                    Case VarRule.HomogenIncreasDeacreaseUnLimited
                        If trail <= (l2y - l2x) / 2 + l2x Then
                            ldir = 1
                        Else
                            ldir = -1
                        End If
                        ' Step of up to va divided by a quarter of mycnthr: va 6 with mycnthr 8
                        ' allows up to 3 pixels per point.
                        lsvar = rand.NextDouble * (va / (mycnthr / 4)) * ldir
                        lseg.Y = lsside.Y - lsvar
                End Select

                ' Keeps the point no deeper than the inner limit plus a small random margin, and
                ' at least a random fraction of Pixvar below y = 0.
                lseg.Y = Math.Min(lseg.Y, sy1 - oeex + rand.NextDouble * Pixvar * ldir)
                lseg.Y = Math.Max(lseg.Y, 0 + rand.NextDouble * Pixvar)
            End If
            ' Only edge points feed the extremes; corner points never do.
            If lseg.Y < miny Then
                miny = lseg.Y
            End If
            mySPoints.Add(lseg)
            ' lsside is the neighbour that the next point's rule reads.
            lsside = lseg
            trail += seqx
        Loop


        ' Right side, top to bottom. It mirrors the top side, with X as the free coordinate and
        ' larger X meaning outward.
        xd = -1
        ldir = 1
        trail = l3x + (1 - vrfx / 2) * lvy
        Do While trail < l3y
            lr += 1
            lseg = New EPoint(0, 0, EPoint.Side.Right, lr, False)
            lseg.Y = trail + rand.NextDouble * lvy
            If xd = -1 Then
                lsvar = rand.NextDouble * (l1y / 2)
                lseg.X = myEPoints(3).X + lsvar
                xd = 0
            ElseIf trail + seqy >= l3y Then
                lsvar = rand.NextDouble * (l1y / 2)
                lseg.X = myEPoints(4).X + lsvar
                If lsside.X < lseg.X Then
                    If rand.NextDouble > 0.5 Then
                        ldir = 1
                    Else
                        ldir = -1
                    End If
                    lseg.X = lsside.X + rand.NextDouble * Pixvar * ldir
                End If
            Else
                If rand.NextDouble > 0.5 Then
                    ldir = 1
                Else
                    ldir = -1
                End If
                Pixvar = va * vfx
                Select Case myrule
                    Case VarRule.FullRandomVariationLimited
                        lsvar = rand.NextDouble * Pixvar * ldir
                        lseg.X = lsside.X + lsvar
                    Case VarRule.FullRandomVariationUnLimited
                        ' Unlimited rule: from the inner right limit ex1 + oeex outward by up to
                        ' va.
                        lseg.X = ex1 + oeex + rand.NextDouble * va
                    Case VarRule.HomogenIncreasDeacreaseLimited
                        If trail <= (l3y - l3x) / 2 + l3x Then
                            ldir = 1
                        Else
                            ldir = -1
                        End If
                        lsvar = rand.NextDouble * Pixvar * ldir
                        lseg.X = lsside.X + lsvar
                    Case VarRule.HomogenIncreasDeacreaseUnLimited
                        If trail <= (l3y - l3x) / 2 + l3x Then
                            ldir = 1
                        Else
                            ldir = -1
                        End If
                        lsvar = rand.NextDouble * (va / (mycnthr / 4)) * ldir
                        lseg.X = lsside.X + lsvar
                End Select

                ' Clamps between the inner right limit and oframe.Width less a random fraction of
                ' Pixvar.
                lseg.X = Math.Max(lseg.X, ex1 + oeex + rand.NextDouble * Pixvar * ldir)
                lseg.X = Math.Min(lseg.X, oframe.Width - rand.NextDouble * Pixvar)

            End If
            If lseg.X > maxx Then
                maxx = lseg.X
            End If
            mySPoints.Add(lseg)
            lsside = lseg
            trail += seqy
        Loop

        ' Bottom side, right to left. Stations count down from l2y and the jitter is subtracted;
        ' larger Y is outward.
        trail = l2y - (1 - vrfx / 2) * lvx
        xd = -1
        Do While trail > l2x
            lr += 1
            lseg = New EPoint(0, 0, EPoint.Side.Bottom, lr, False)
            lseg.X = trail - rand.NextDouble * lvx
            If xd = -1 Then
                lsvar = rand.NextDouble * (l1y / 2)
                lseg.Y = myEPoints(5).Y + lsvar
                xd = 0
            ElseIf trail - seqx <= l2x Then
                lsvar = rand.NextDouble * (l1y / 2)
                lseg.Y = myEPoints(6).Y + lsvar
                If lsside.Y < lseg.Y Then
                    If rand.NextDouble > 0.5 Then
                        ldir = 1
                    Else
                        ldir = -1
                    End If
                    lseg.Y = lsside.Y + rand.NextDouble * Pixvar * ldir
                End If
            Else
                If rand.NextDouble > 0.5 Then
                    ldir = 1
                Else
                    ldir = -1
                End If
                Pixvar = va * vfx
                Select Case myrule
                    Case VarRule.FullRandomVariationLimited
                        lsvar = rand.NextDouble * Pixvar * ldir
                        lseg.Y = lsside.Y + lsvar
                    Case VarRule.FullRandomVariationUnLimited
                        ' Unlimited rule: from the inner bottom limit ey1 + oeex outward by up to
                        ' va.
                        lseg.Y = ey1 + oeex + rand.NextDouble * va
                    Case VarRule.HomogenIncreasDeacreaseLimited
                        If trail >= (l2y - l2x) / 2 + l2x Then
                            ldir = 1
                        Else
                            ldir = -1
                        End If

                        lsvar = rand.NextDouble * Pixvar * ldir
                        lseg.Y = lsside.Y + lsvar
                    Case VarRule.HomogenIncreasDeacreaseUnLimited
                        If trail >= (l2y - l2x) / 2 + l2x Then
                            ldir = 1
                        Else
                            ldir = -1
                        End If
                        lsvar = rand.NextDouble * (va / (mycnthr / 4)) * ldir
                        lseg.Y = lsside.Y + lsvar
                End Select
                ' Clamps between the inner bottom limit and oframe.Height.
                lseg.Y = Math.Max(lseg.Y, ey1 + oeex + rand.NextDouble * Pixvar * ldir)
                lseg.Y = Math.Min(lseg.Y, oframe.Height - rand.NextDouble * Pixvar)

            End If
            If lseg.Y > maxy Then
                maxy = lseg.Y
            End If
            mySPoints.Add(lseg)
            lsside = lseg
            trail -= seqx
        Loop


        ' Left side, bottom to top, with stations counting down from l3y; smaller X is outward.
        trail = l3y - (1 - vrfx / 2) * lvy
        xd = -1
        Do While trail > l3x
            lseg = New EPoint(0, 0, EPoint.Side.Left, lr, False)
            lseg.Y = trail + rand.NextDouble * lvy
            If xd = -1 Then
                lsvar = rand.NextDouble * (l1y / 2)
                lseg.X = myEPoints(7).X - lsvar
                xd = 0
            ElseIf trail - seqy <= l3x Then
                lsvar = rand.NextDouble * (l1y / 2)
                lseg.X = myEPoints(8).X - lsvar
                If lsside.X > lseg.X Then
                    If rand.NextDouble > 0.5 Then
                        ldir = 1
                    Else
                        ldir = -1
                    End If
                    lseg.X = lsside.X + rand.NextDouble * Pixvar * ldir
                End If
            Else

                If rand.NextDouble > 0.5 Then
                    ldir = 1
                Else
                    ldir = -1
                End If
                Pixvar = va * vfx
                Select Case myrule
                    Case VarRule.FullRandomVariationLimited
                        lsvar = rand.NextDouble * Pixvar * ldir
                        lseg.X = lsside.X + lsvar
                    Case VarRule.FullRandomVariationUnLimited
                        ' Unlimited rule: from the inner left limit sx1 - oeex outward by up to
                        ' va.
                        lseg.X = sx1 - oeex - rand.NextDouble * va
                    Case VarRule.HomogenIncreasDeacreaseLimited
                        If trail >= (l3y - l3x) / 2 + l3x Then
                            ldir = 1
                        Else
                            ldir = -1
                        End If
                        lsvar = rand.NextDouble * Pixvar * ldir
                        lseg.X = lsside.X - lsvar
                    Case VarRule.HomogenIncreasDeacreaseUnLimited
                        If trail >= (l3y - l3x) / 2 + l3x Then
                            ldir = 1
                        Else
                            ldir = -1
                        End If
                        lsvar = rand.NextDouble * (va / (mycnthr / 4)) * ldir
                        lseg.X = lsside.X - lsvar
                End Select
                ' Clamps between the inner left limit and a small random margin right of x = 0.
                lseg.X = Math.Min(lseg.X, sx1 - oeex + rand.NextDouble * Pixvar * ldir)
                lseg.X = Math.Max(lseg.X, 0 + rand.NextDouble * Pixvar)

            End If

            If lseg.X < minx Then
                minx = lseg.X
            End If
            mySPoints.Add(lseg)
            lsside = lseg
            trail -= seqy
        Loop

        ' Bounding size is the edge extremes plus the myssw margin, and the offsets record where
        ' the box started before the shift. For example, minx 1 and maxx 110 with myssw 0 give
        ' myswidth 109.
        myswidth = Math.Abs(CShort((maxx) - (minx))) + myssw
        mysheight = CShort(maxy - miny) + myssw
        myxoff = minx + myssw
        myyoff = miny + myssw

        ' Every point shifts by the same minimum, so the leftmost and topmost edge points land on
        ' x = 0 and y = 0, and corner points keep their position relative to them.
        For Each mypnt In myEPoints
            mypnt.X -= minx
            mypnt.Y -= miny
        Next
        For Each mypnt In mySPoints
            mypnt.X -= minx
            mypnt.Y -= miny
        Next
    End Sub
    ''' <summary>
    ''' Renders the Calculate_Points outline into mystruct, in this order: an optional debug
    ''' backdrop, the base fill (a colour or a random texture crop), and the structure layers. Then
    ''' myloops passes each add a light band along the left and top and a shadow band along the
    ''' right and bottom. A drop edge outside the right and bottom is drawn on the first pass only.
    ''' The drawing is rendered to a RenderTargetBitmap and copied into mystruct.
    ''' </summary>
    Private Sub Create_Structure()
        Dim locline As LineSegment
        Dim pathFigure1 As PathFigure
        Dim pathFigure2 As PathFigure
        Dim pathGeometry1 As PathGeometry
        Dim pathGeometry2 As PathGeometry
        Dim sidt As Double
        Dim bFill As Byte()
        Dim spnt As Short
        Dim locen As Short
        Dim lbrushes As New List(Of ImageBrush)
        Dim layerbrush As ImageBrush
        Dim lcol As Color
        Dim myBrush As SolidColorBrush
        Dim dc As DrawingContext
        Dim drvis As DrawingVisual
        Dim sb As SolidColorBrush
        Dim strtd As LinearGradientBrush
        Dim strtl As LinearGradientBrush
        Dim lusecol As Boolean
        Dim pnstart As Boolean
        Dim pensh As Pen
        Dim pens As Pen
        Dim penl As Pen
        Dim penp As Pen
        Dim penpp As Pen
        Dim pnts As List(Of Point)
        Dim pnts2 As List(Of Point)
        Dim sopct As ImageBrush
        Dim cc As Integer
        Dim pntFirstRim As New Point
        Dim pntLowerShadow As New Point
        Dim delta As Double
        Dim rand As Random
        Dim tPnt As Point
        Dim brush1 As ImageBrush
        Dim rect As Int32Rect
        Dim alpha As Double
        Dim localpnt2 As EPoint

        ' Black brush for the drop edge; its opacity is set to the shadow density below.
        sb = New SolidColorBrush(Colors.Black)

        pathFigure1 = New PathFigure
        pathFigure2 = New PathFigure
        pathGeometry1 = New PathGeometry
        pathGeometry2 = New PathGeometry

        rand = New Random

        ' These pens only mark points when mydrawpoints is set.
        pensh = New Pen(New SolidColorBrush(Colors.Red), 1)
        pens = New Pen(New SolidColorBrush(Colors.Yellow), 1)
        penl = New Pen(New SolidColorBrush(Colors.Blue), 1)
        penp = New Pen(New SolidColorBrush(Colors.Magenta), 1)
        penpp = New Pen(New SolidColorBrush(Colors.YellowGreen), 1)

        lcol = ccon.ConvertFrom("#AAFFFFFF")
        myBrush = New SolidColorBrush(lcol)

        ' Render target sized to the bounding box plus the myssw margin, at 96 DPI so that one
        ' unit is one pixel.
        Dim bmp1 As RenderTargetBitmap = New RenderTargetBitmap(CInt(myswidth + myssw), CInt(mysheight + myssw), 96, 96, PixelFormats.Pbgra32)
        Dim pxstride As Int32

        pnstart = False

        ' The colour fill is used only when UseColor is on and a non-default colour is set. With
        ' UseColor on but no colour, the texture is used. If there is no texture either, nothing
        ' is rendered and mystruct keeps its previous image.
        If myusecol And mycolor = Nothing Then
            If mytex Is Nothing Then
                Exit Sub
            Else
                lusecol = False
            End If

        ElseIf myusecol Then
            lusecol = True
        Else
            lusecol = False
        End If

        alpha = 1

        mystruct = New WriteableBitmap(CInt(myswidth + myssw), CInt(mysheight + myssw), 96, 96, PixelFormats.Bgra32, Nothing)

        ' Random crop of the base texture, exactly the size of the box, taken only when the
        ' texture is used. Random.Next throws for a negative bound, so the texture must be at
        ' least myswidth by mysheight pixels. The same holds for every structure, shadow and light
        ' bitmap below.
        If Not lusecol Then
            Dim texrect As Int32Rect = New Int32Rect(rand.Next(mytex.PixelWidth - myswidth), rand.Next(mytex.PixelHeight - mysheight), myswidth, mysheight)

            brush1 = New ImageBrush(New CroppedBitmap(mytex, texrect))
        End If

        ' Each layer gets its own random crop and an opacity of mystdens times a falling weight.
        ' With three layers and mystdens 0.3, the opacities are 0.3, 0.2 and 0.1.
        For Each lb In mystructs
            Dim texrect2 As Int32Rect = New Int32Rect(rand.Next(lb.PixelWidth - myswidth), rand.Next(lb.PixelHeight - mysheight), myswidth, mysheight)

            layerbrush = New ImageBrush(New CroppedBitmap(lb, texrect2))
            layerbrush.Opacity = mystdens * alpha
            lbrushes.Add(layerbrush)
            alpha -= 1 / mystructs.Count
        Next

        strtd = New LinearGradientBrush(Colors.Black, Color.FromArgb(55, 40, 40, 40), 0)
        strtd.Opacity = mysdens
        strtl = New LinearGradientBrush(Colors.Black, Color.FromArgb(55, 40, 40, 40), 90)
        strtl.Opacity = mysdens


        sb.Opacity = mysdens

        drvis = New DrawingVisual
        dc = drvis.RenderOpen

        ' Debug aid: a translucent white backdrop that makes the outline and point marks visible.
        If mydrawpoints Then
            dc.DrawRectangle(myBrush, Nothing, New Rect(0, 0, mystruct.PixelWidth, mystruct.PixelHeight))
        End If

        ' Closed outline, clockwise: corner 1, the mycnthr top points, corners 2 and 3, the
        ' mycntvr right points, corners 4 and 5, the bottom points, corners 6 and 7, then the left
        ' points and corner 8. Segments are added with isStroked False, so only the fill shows.
        pathFigure1.StartPoint = myEPoints(1).Point

        For spnt = 0 To mycnthr - 1
            locline = New LineSegment(mySPoints(spnt).Point, False)
            pathFigure1.Segments.Add(locline)
        Next
        locline = New LineSegment(myEPoints(2).Point, False)
        pathFigure1.Segments.Add(locline)

        ' After a VB For loop the counter is one past its end, so spnt is now the index of the
        ' first right-side point.
        locen = spnt
        locline = New LineSegment(myEPoints(3).Point, False)
        pathFigure1.Segments.Add(locline)

        For spnt = locen To mycntvr - 1 + locen
            locline = New LineSegment(mySPoints(spnt).Point, False)
            pathFigure1.Segments.Add(locline)
        Next
        locline = New LineSegment(myEPoints(4).Point, False)
        pathFigure1.Segments.Add(locline)

        locen = spnt
        locline = New LineSegment(myEPoints(5).Point, False)
        pathFigure1.Segments.Add(locline)

        For spnt = locen To mycnthr - 1 + locen
            locline = New LineSegment(mySPoints(spnt).Point, False)
            pathFigure1.Segments.Add(locline)
        Next
        locline = New LineSegment(myEPoints(6).Point, False)
        pathFigure1.Segments.Add(locline)

        locen = spnt
        locline = New LineSegment(myEPoints(7).Point, False)
        pathFigure1.Segments.Add(locline)

        For spnt = locen To mycntvr - 1 + locen
            locline = New LineSegment(mySPoints(spnt).Point, False)
            pathFigure1.Segments.Add(locline)
        Next
        locline = New LineSegment(myEPoints(8).Point, False)
        pathFigure1.Segments.Add(locline)


        pathFigure1.IsFilled = True
        pathFigure1.IsClosed = True

        pathGeometry1.Figures.Add(pathFigure1)
        ' The same geometry serves the base fill and every structure layer, so all of them cover
        ' exactly the outline.
        If lusecol Then
            dc.DrawGeometry(New SolidColorBrush(mycolor), Nothing, pathGeometry1)
        Else
            dc.DrawGeometry(brush1, Nothing, pathGeometry1)
        End If

        For Each lbrush As ImageBrush In lbrushes

            dc.DrawGeometry(lbrush, Nothing, pathGeometry1)

        Next

        ' Each pass draws another light and shadow band with fresh random crops and offsets.
        ' Dividing the densities by myloops keeps the total similar: shadow density 0.3 over 3
        ' passes gives 0.1 per pass.
        For cc = 1 To myloops
            rect = New Int32Rect(rand.Next(myshadow.PixelWidth - myswidth), rand.Next(myshadow.PixelHeight - mysheight), myswidth, mysheight)

            sopct = New ImageBrush(New CroppedBitmap(myshadow, rect))

            rect = New Int32Rect(rand.Next(mylight.PixelWidth - myswidth), rand.Next(mylight.PixelHeight - mysheight), myswidth, mysheight)

            sopct.Opacity = mysdens / myloops

            brush1 = New ImageBrush(New CroppedBitmap(mylight, rect))

            brush1.Opacity = myldens / myloops


            ' Light band: follows the outline from corner 7 up the left side and along the top to
            ' corner 3. It then returns along a parallel inner line (pnts), offset inward by mylcw,
            ' forming a closed strip.
            pathFigure1 = New PathFigure
            pathGeometry1 = New PathGeometry

            pathFigure1.StartPoint = myEPoints(7).Point

            spnt = 0

            tPnt = New Point(0, 0)
            pnts = New List(Of Point)

            ' Finds the first left-side point. The left side runs bottom to top, so this is the
            ' point nearest corner 7.
            For Each localpnt2 In mySPoints

                If localpnt2.PSide = EPoint.Side.Left Then

                    spnt = mySPoints.IndexOf(localpnt2)
                    Exit For

                End If

            Next

            pnstart = True

            localpnt2 = mySPoints(spnt)

            Do Until localpnt2.PSide <> EPoint.Side.Left

                tPnt = New Point(0, 0)

                tPnt.Y = localpnt2.Y

                ' The first inner point, next to corner 7, is shifted less far inward and moved
                ' most of the way down toward corner 7, so the strip tapers. It is kept in
                ' pntLowerShadow for the shadow band to join.
                If pnstart Then

                    tPnt.X = localpnt2.X + mylcw * 0.5 + rand.NextDouble * mylcw * 0.25
                    delta = myEPoints(7).Y - localpnt2.Y
                    tPnt.Y += delta * 0.75 + rand.NextDouble * delta * 0.25
                    pntLowerShadow = tPnt
                    pnstart = False
                Else
                    ' The other left inner points lie 0.65 to 1.0 times mylcw inside their edge
                    ' points.
                    tPnt.X = localpnt2.X + mylcw * 0.65 + rand.NextDouble * mylcw * 0.35
                End If

                If mydrawpoints Then
                    dc.DrawEllipse(Nothing, penp, localpnt2.Point, 1, 1)
                End If


                locline = New LineSegment(localpnt2.Point, False)
                pathFigure1.Segments.Add(locline)

                ' Inserting at the front reverses the order. After the top side, pnts therefore
                ' runs from the top-right back to the bottom-left and closes the strip without
                ' crossing.
                pnts.Insert(0, tPnt)

                spnt += 1


                ' Left points are the last in mySPoints, so running past the end of the list ends
                ' the loop.
                Try
                    localpnt2 = mySPoints(spnt)
                Catch ex As Exception
                    Exit Do
                End Try
            Loop

            locline = New LineSegment(myEPoints(8).Point, False)
            pathFigure1.Segments.Add(locline)

            locline = New LineSegment(myEPoints(1).Point, False)
            pathFigure1.Segments.Add(locline)

            For Each localpnt2 In mySPoints

                If localpnt2.PSide = EPoint.Side.Top Then

                    spnt = mySPoints.IndexOf(localpnt2)
                    Exit For

                End If

            Next

            pnstart = True

            localpnt2 = mySPoints(spnt)

            Do Until localpnt2.PSide <> EPoint.Side.Top


                tPnt = New Point(0, 0)

                tPnt.X = localpnt2.X

                If pnstart Then

                    ' The first top inner point is placed diagonally in from corner 1: 35–60% of
                    ' its gap across. It also sits below both the edge point's mylcw offset and a
                    ' similar share of corner 8's gap, so the strip turns the corner smoothly.
                    delta = Math.Abs(myEPoints(1).X - localpnt2.X)
                    tPnt.X = myEPoints(1).X + delta * 0.35 + rand.NextDouble * (delta * 0.25)
                    delta = Math.Abs(myEPoints(8).Y - localpnt2.Y)
                    tPnt.Y = Math.Max(localpnt2.Y + mylcw * 0.65 + rand.NextDouble * mylcw * 0.35, myEPoints(8).Y + delta * 0.35 + rand.NextDouble * (delta * 0.25))

                    pnstart = False

                ElseIf mySPoints(spnt + 1).PSide = EPoint.Side.Right Then
                    tPnt.Y = Math.Max(localpnt2.Y, myEPoints(3).Y) + mylcw * 0.5 + rand.NextDouble * mylcw * 0.25
                    delta = myEPoints(3).X - localpnt2.X
                    tPnt.X += delta * 0.55 + rand.NextDouble * delta * 0.25
                    pntFirstRim = tPnt
                Else
                    tPnt.Y = localpnt2.Y + mylcw * 0.65 + rand.NextDouble * mylcw * 0.35
                End If

                If mydrawpoints Then
                    dc.DrawEllipse(Nothing, pensh, localpnt2.Point, 1, 1)
                End If

                locline = New LineSegment(localpnt2.Point, False)
                pathFigure1.Segments.Add(locline)


                pnts.Insert(0, tPnt)

                spnt += 1
                localpnt2 = mySPoints(spnt)
            Loop

            locline = New LineSegment(myEPoints(2).Point, False)
            pathFigure1.Segments.Add(locline)

            locline = New LineSegment(myEPoints(3).Point, False)
            pathFigure1.Segments.Add(locline)

            ' Closes the strip through the inner points, in the reversed order described above.
            For Each tPnt In pnts
                If mydrawpoints Then
                    dc.DrawEllipse(Nothing, pens, tPnt, 1, 1)
                End If

                locline = New LineSegment(tPnt, False)
                pathFigure1.Segments.Add(locline)

            Next

            pathFigure1.IsFilled = True
            pathFigure1.IsClosed = True

            pathGeometry1.Figures.Add(pathFigure1)


            ' Fills with the light crop brush at opacity myldens / myloops.
            dc.DrawGeometry(brush1, Nothing, pathGeometry1)


            ' Shadow band: same pattern, from corner 3 down the right side and along the bottom to
            ' corner 7, with inner points offset by myscw. On the first pass the drop-edge figures
            ' in pathFigure2 are built alongside it.
            pnts = New List(Of Point)
            pnts2 = New List(Of Point)

            pathFigure1 = New PathFigure
            pathGeometry1 = New PathGeometry

            pathFigure1.StartPoint = myEPoints(3).Point

            spnt = 0

            ' Drop edge, first pass only: a polygon outside the right side, shifted right by myssw
            ' and clipped to the bitmap width.
            If cc = 1 Then

                tPnt = Nothing

                ' If the step from corner 2 to corner 3 drops further than it moves right, the
                ' polygon starts at corner 2, otherwise at corner 3. tPnt.Y is where a 45-degree
                ' line from that corner reaches x = myswidth.
                If myEPoints(3).Y - myEPoints(2).Y > myEPoints(3).X - myEPoints(2).X Then
                    tPnt.Y = myEPoints(2).Y + myswidth - myEPoints(2).X
                    pathFigure2.StartPoint = myEPoints(2).Point
                Else
                    tPnt.Y = myEPoints(3).Y + myswidth - myEPoints(3).X
                    pathFigure2.StartPoint = myEPoints(3).Point
                End If

                locline = New LineSegment(myEPoints(3).Point, False)
                pathFigure2.Segments.Add(locline)

                tPnt.X = Math.Min(myEPoints(3).X + myssw, mystruct.PixelWidth)
                pnts2.Insert(0, tPnt)
            End If

            For Each localpnt2 In mySPoints

                If localpnt2.PSide = EPoint.Side.Right Then

                    spnt = mySPoints.IndexOf(localpnt2)
                    Exit For

                End If

            Next

            localpnt2 = mySPoints(spnt)

            Do Until localpnt2.PSide <> EPoint.Side.Right

                tPnt = Nothing

                ' The first right inner point reuses pntFirstRim, so the shadow band meets the end
                ' of the light band.
                If mySPoints(spnt - 1).PSide <> EPoint.Side.Right Then
                    tPnt = pntFirstRim
                Else
                    tPnt.Y = localpnt2.Y
                    ' The other right inner points lie 0.65 to 1.0 times myscw left of their edge
                    ' points.
                    tPnt.X = localpnt2.X - myscw * 0.65 - rand.NextDouble * myscw * 0.35
                End If

                If mydrawpoints Then
                    dc.DrawEllipse(Nothing, pens, localpnt2.Point, 1, 1)
                End If


                locline = New LineSegment(localpnt2.Point, False)
                pathFigure1.Segments.Add(locline)

                pnts.Insert(0, tPnt)

                If cc = 1 Then

                    locline = New LineSegment(localpnt2.Point, False)
                    pathFigure2.Segments.Add(locline)

                    tPnt = Nothing
                    tPnt.Y = localpnt2.Y
                    tPnt.X = Math.Min(localpnt2.X + myssw, mystruct.PixelWidth)

                    ' While pnts2 holds only the starting diagonal point, a first outer point less
                    ' than myssw below it replaces that point, and is also inserted again below.
                    If tPnt.Y < pnts2(0).Y + myssw And pnts2.Count = 1 Then
                        pnts2(0) = tPnt
                    End If

                    pnts2.Insert(0, tPnt)


                End If

                spnt += 1


                Try
                    localpnt2 = mySPoints(spnt)
                Catch ex As Exception

                    Exit Do
                End Try
            Loop


            localpnt2 = New EPoint(myEPoints(4).Point, EPoint.Side.Right)
            locline = New LineSegment(localpnt2.Point, False)
            pathFigure1.Segments.Add(locline)

            If cc = 1 Then
                locline = New LineSegment(localpnt2.Point, False)
                pathFigure2.Segments.Add(locline)

            End If

            localpnt2 = New EPoint(myEPoints(5).Point, EPoint.Side.Bottom)
            locline = New LineSegment(localpnt2.Point, False)
            pathFigure1.Segments.Add(locline)

            If cc = 1 Then

                locline = New LineSegment(localpnt2.Point, False)
                pathFigure2.Segments.Add(locline)

                tPnt = Nothing

                ' sidt is the per-axis offset of a diagonal step 1.2 * myssw long. For example,
                ' myssw 5 gives sidt ≈ 4.24, a 6-pixel step at 45 degrees.
                sidt = Math.Sqrt((Math.Pow(1.2 * myssw, 2)) / 2)

                ' Outer corner point diagonally beyond corner 4, clipped to the box.
                tPnt.Y = Math.Min(myEPoints(4).Y + sidt, mysheight)
                tPnt.X = Math.Min(myEPoints(4).X + sidt, myswidth)

                pnts2.Insert(0, tPnt)

                ' pnts2 was built by inserting at the front, so this walks the outer line from the
                ' bottom-right corner back to the top and closes the right drop polygon.
                For Each localpnt In pnts2
                    If mydrawpoints Then
                        dc.DrawEllipse(Nothing, penl, localpnt, 1, 1)
                    End If
                    locline = New LineSegment(localpnt, False)
                    pathFigure2.Segments.Add(locline)

                Next


                pathFigure2.IsFilled = True
                pathFigure2.IsClosed = True

                pathGeometry2.Figures.Add(pathFigure2)

                dc.DrawGeometry(sb, Nothing, pathGeometry2)

                ' Second drop polygon, below the bottom side. It starts at corner 5 and shares the
                ' diagonal point beyond corner 4 with the right polygon, so the two meet.
                pnts2 = New List(Of Point)
                pathFigure2 = New PathFigure
                pathGeometry2 = New PathGeometry

                pathFigure2.StartPoint = myEPoints(5).Point

                tPnt.Y = Math.Min(myEPoints(4).Y + sidt, mysheight)
                tPnt.X = Math.Min(myEPoints(4).X + sidt, myswidth)

                pnts2.Insert(0, tPnt)

                localpnt2 = New EPoint(myEPoints(5).Point, EPoint.Side.Bottom)
                locline = New LineSegment(localpnt2.Point, False)
                pathFigure2.Segments.Add(locline)

                tPnt = Nothing

                sidt = Math.Sqrt((Math.Pow(1.2 * myssw, 2)) / 2)

                tPnt.Y = Math.Min(myEPoints(5).Y + sidt, mysheight)
                tPnt.X = Math.Min(myEPoints(5).X + sidt, myswidth)

            End If

            For Each localpnt2 In mySPoints

                If localpnt2.PSide = EPoint.Side.Bottom Then

                    spnt = mySPoints.IndexOf(localpnt2)
                    Exit For

                End If

            Next

            pnstart = True


            localpnt2 = mySPoints(spnt)

            Do Until localpnt2.PSide <> EPoint.Side.Bottom

                tPnt = Nothing

                ' The last bottom point, where the next entry is on the left side, reuses
                ' pntLowerShadow, so the shadow band ends where the light band began.
                If mySPoints(spnt + 1).PSide <> EPoint.Side.Bottom Then
                    tPnt = pntLowerShadow
                Else
                    tPnt.X = localpnt2.X
                    ' The other bottom inner points lie 0.65 to 1.0 times myscw above their edge
                    ' points.
                    tPnt.Y = localpnt2.Y - myscw * 0.65 - rand.NextDouble * myscw * 0.35
                End If

                ' The first bottom inner point's X is limited to that of the last entry in pnts,
                ' the first right inner point, so the band does not cross itself at the
                ' bottom-right.
                If pnstart Then
                    tPnt.X = Math.Min(pnts(pnts.Count - 1).X, localpnt2.X)
                    pnstart = False
                End If

                If mydrawpoints Then
                    dc.DrawEllipse(Nothing, penl, localpnt2.Point, 1, 1)
                End If


                locline = New LineSegment(localpnt2.Point, False)
                pathFigure1.Segments.Add(locline)

                pnts.Insert(0, tPnt)

                If cc = 1 Then

                    locline = New LineSegment(localpnt2.Point, False)
                    pathFigure2.Segments.Add(locline)

                    tPnt = Nothing
                    tPnt.X = localpnt2.X
                    ' Outer bottom point, myssw below its edge point and clipped to the bitmap
                    ' height.
                    tPnt.Y = Math.Min(localpnt2.Y + myssw, mystruct.PixelHeight)

                    pnts2.Insert(0, tPnt)


                End If


                spnt += 1

                ' The bottom points are followed by the left points, and the change of side ends
                ' the loop.
                localpnt2 = mySPoints(spnt)

            Loop
            locline = New LineSegment(myEPoints(6).Point, False)
            pathFigure1.Segments.Add(locline)

            locline = New LineSegment(myEPoints(7).Point, False)
            pathFigure1.Segments.Add(locline)

            If cc = 1 Then

                tPnt = Nothing
                locline = New LineSegment(myEPoints(6).Point, False)
                pathFigure2.Segments.Add(locline)
                ' If corner 6 to corner 7 drops more than it moves, the end X is where a 45-degree
                ' line from corner 6 meets y = mysheight, or the last outer X if that is smaller.
                ' Otherwise the polygon also passes through corner 7, and the end X is the
                ' smallest of corner 6's X, the last outer X and corner 7's projection.
                If myEPoints(6).Y - myEPoints(7).Y > myEPoints(6).X - myEPoints(7).X Then
                    tPnt.X = Math.Min(myEPoints(6).X + mysheight - myEPoints(6).Y, pnts2(0).X)
                Else
                    tPnt.X = Math.Min(Math.Min(myEPoints(6).X, pnts2(0).X), myEPoints(7).X + mysheight - myEPoints(7).Y)

                    locline = New LineSegment(myEPoints(7).Point, False)
                    pathFigure2.Segments.Add(locline)
                End If
                tPnt.Y = Math.Min(myEPoints(6).Y + myssw, mystruct.PixelHeight)

                ' If the last outer point is closer than myssw horizontally, the end point is
                ' raised so it stays on a 45-degree line from that point.
                If pnts2(0).X < tPnt.X + myssw Then
                    tPnt.Y = pnts2(0).Y - Math.Abs(pnts2(0).X - tPnt.X)
                End If
                pnts2.Insert(0, tPnt)

                For Each localpnt In pnts2

                    If mydrawpoints Then
                        dc.DrawEllipse(Nothing, penl, localpnt, 1, 1)
                    End If

                    locline = New LineSegment(localpnt, False)
                    pathFigure2.Segments.Add(locline)

                Next

                pathFigure2.IsFilled = True
                pathFigure2.IsClosed = True

                pathGeometry2.Figures.Add(pathFigure2)

                dc.DrawGeometry(sb, Nothing, pathGeometry2)
            End If


            ' Closes the shadow strip back along its reversed inner points.
            For Each localpnt In pnts

                If mydrawpoints Then
                    dc.DrawEllipse(Nothing, penpp, localpnt, 1, 1)
                End If

                locline = New LineSegment(localpnt, False)
                pathFigure1.Segments.Add(locline)

            Next

            pathFigure1.IsFilled = True
            pathFigure1.IsClosed = True

            pathGeometry1.Figures.Add(pathFigure1)

            ' Fills with the shadow crop brush at opacity mysdens / myloops.
            dc.DrawGeometry(sopct, Nothing, pathGeometry1)

        Next

        ' Debug aid: larger circles mark all eight corner points.
        If mydrawpoints Then
            dc.DrawEllipse(Nothing, pens, myEPoints(1).Point, 3, 3)
            dc.DrawEllipse(Nothing, pensh, myEPoints(2).Point, 3, 3)
            dc.DrawEllipse(Nothing, pens, myEPoints(3).Point, 3, 3)
            dc.DrawEllipse(Nothing, pensh, myEPoints(4).Point, 3, 3)
            dc.DrawEllipse(Nothing, pens, myEPoints(5).Point, 3, 3)
            dc.DrawEllipse(Nothing, pensh, myEPoints(6).Point, 3, 3)
            dc.DrawEllipse(Nothing, pens, myEPoints(7).Point, 3, 3)
            dc.DrawEllipse(Nothing, pensh, myEPoints(8).Point, 3, 3)
        End If
        dc.Close()

        ' Rasterises the drawing. The geometry is in pixel units at 96 DPI, so it maps one to one
        ' onto the bitmap.
        bmp1.Render(drvis)

        ' 4 bytes per pixel for 32-bit rows.
        pxstride = CInt((myswidth + myssw) * 4)
        ' ReDim takes an upper bound, so the buffer has one byte more than width * height * 4,
        ' which covers everything CopyPixels writes.
        ReDim bFill(CInt((myswidth + myssw) * (mysheight + myssw) * 4))

        bmp1.CopyPixels(bFill, pxstride, 0)

        ' Copies the rendered pixels into mystruct, replacing its whole area.
        mystruct.WritePixels(New Int32Rect(0, 0, (CInt(myswidth + myssw)), CInt(mysheight + myssw)), bFill, pxstride, 0)

    End Sub
End Class
