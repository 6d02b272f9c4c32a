' Draws and maintains the drafting viewport's UCS helpers: U and V axis lines and arrow meshes, an
' origin symbol, and a square outline of the working plane. Points move between three spaces
' through shared helpers: world coordinates, 2D working-plane coordinates (GetWorkingPlanePoint
' and GetRealPlanePoint), and screen pixels (WorldToScreen and ScreenToPlane). DrawUCSAxes sets
' U_Sign and V_Sign and caches the last arrow tips in axisp1 and axisp2, which RemoveArrowAxis
' clears. DoAxisParallelize uses GetUVAngles and DrawUCSAxes to line the plane up with the screen.
' The quad outline exists only while bQuadPlaneOn is set, and ToggleQuadPlane depends on removing
' the quad before it flips that flag.
Option Strict Off
Option Explicit On

Imports devDept.Eyeshot.Translators
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Graphics

Namespace DraftingViewportLayoutNameSpace
Partial Class DraftingViewportLayout
    Inherits devDept.Eyeshot.ViewportLayout


    ''' <summary>
    ''' Builds axes about 40 pixels long at the current zoom. It lays the U axis along the in-plane
    ''' direction of the two UCS points and the V axis 90 degrees from it. It then either draws
    ''' lines, labels and arrow meshes, or only places OriginSymbol when the origin-symbol option is
    ''' on.
    ''' </summary>
    Public Sub DrawUCSAxes()
        '   DEPENDENCIES: ScreenToPlane,Distance,PixelSize,PolarPoint,DrawLine,DegreesToRadians,LineInclination
        '     CATEGORIES: Drawing
        '      INPUT/OUT: <none>
        '    ERROR TRAP : Local
        '            NOTE: UCS axes length lenght must be equal or less then length of viewport.

        On Error GoTo ErrorHandler

        Dim iLengthInPixel As Long          'Scale size axes length in pixels
        Dim d As Double, MyPixelSize As Double
        Dim p1, p2 As Point3D
        Dim pp1 As System.Drawing.Point
        Dim pp2 As System.Drawing.Point
        Dim AngleDegUProject As Double
        Dim PlaneScale As Double, ScaledAxesLen As Double
        Dim PlaneVertex1, PlaneVertex2, PlaneVertex3, PlaneVertex4 As Point3D
        Dim wp1, wp2, wp3, wp4, wsp1, wsp2 As Point3D
        Dim wpu1, wsp3, wsp4 As Point3D
        Dim wp2_WorldToScreen As Point3D
        Dim wp3_WorldToScreen As Point3D
        Dim wp4_WorldToScreen As Point3D
        Dim LineWidthInPixel As Integer
        Dim TextSize As Single


        ' Fixed target of 40 pixels; PlaneScale of 1 leaves it unscaled, and both also feed the
        ' cap on the measured length below.
        iLengthInPixel = 40
        PlaneScale = 1

        ' Nothing is drawn while ShowDrawing is set, and the steps below also return early while
        ' ItemsToDelete holds entries or PixelSize returns zero.
        If ShowDrawing = True Then Exit Sub

        MyPixelSize = PixelSize(iLengthInPixel)

        If Not ItemsToDelete Is Nothing Then
            If ItemsToDelete.Length > 0 Then Exit Sub
        End If

        If MyPixelSize = 0 Then Exit Sub
        ' Projects the viewport centre and a point iLengthInPixel to its right onto mPlane, so
        ' their plane distance is how long 40 pixels are in model units. The halved Width and
        ' Height are converted to Integer implicitly, which Option Strict Off allows.
        pp1 = New System.Drawing.Point(Me.Width / 2, Me.Height / 2)
        pp2 = New System.Drawing.Point(Me.Width / 2 + (iLengthInPixel * PlaneScale), Me.Height / 2)

        p1 = New Point3D(0, 0, 0)
        p2 = New Point3D(0, 0, 0)

        ScreenToPlane(pp1, mPlane, p1)
        ScreenToPlane(pp2, mPlane, p2)

        ' The measured span is capped at MyPixelSize*PlaneScale; for example, a span of 12.5 with
        ' a PixelSize of 8 gives axes 8 units long. If p2 is Nothing, ScaledAxesLen stays 0.
        If p2 Is Nothing = False Then
            d = p1.DistanceTo(p2)
            If d > (MyPixelSize * PlaneScale) Then d = (MyPixelSize * PlaneScale)
            ScaledAxesLen = d
        End If

        ' Signs restart at +1 on every call and are flipped only by the quadrant tests below, so a
        ' -1 from an earlier call does not carry over.
        U_Sign = 1
        V_Sign = 1

        Dim ucs1 As Point3D = WorldToScreen(UCS_X1, UCS_Y1, UCS_Z1)
        Dim ucs2 As Point3D = WorldToScreen(UCS_X2, UCS_Y2, UCS_Z2)

        Dim wucs1, wucs2, wcuenta1, wcuenta2 As Point3D

        wucs1 = New Point3D(UCS_X1, UCS_Y1, UCS_Z1)
        ' UCS points 1 and 2 in working-plane coordinates; point 2 fixes the U direction seen from
        ' point 1.
        wcuenta1 = GetWorkingPlanePoint(wucs1)

        wucs2 = New Point3D(UCS_X2, UCS_Y2, UCS_Z2)
        wcuenta2 = GetWorkingPlanePoint(wucs2)


        ' AngleDegUProject is the in-plane inclination of the line through the two UCS points.
        ' wcuenta2 is then overwritten with the V tip, ScaledAxesLen from wcuenta1 at that angle
        ' plus 90 degrees.
        oMath.LineInclination(wcuenta2.X, wcuenta2.Y, wcuenta1.X, wcuenta1.Y, AngleDegUProject)
        oMath.PolarPoint(wcuenta1.X, wcuenta1.Y, ScaledAxesLen, AngleDegUProject + 90, wcuenta2.X, wcuenta2.Y)

        Dim initp As Point3D = wcuenta1
        Dim uInitp As Point3D = wcuenta1
        Dim vInitp As Point3D = wcuenta1
        ' uInitp becomes the U tip, ScaledAxesLen from the start point along AngleDegUProject.
        oMath.PolarPoint(initp.X, initp.Y, ScaledAxesLen, AngleDegUProject, uInitp.X, uInitp.Y)

        'QUADRANTS
        PlaneVertex1 = New Point3D()
        PlaneVertex2 = New Point3D()
        PlaneVertex3 = New Point3D()
        PlaneVertex4 = New Point3D()
        Dim d1, d2 As Double
        Dim tmpp3, tmpp4 As Point3D

        ' Trial corner a quarter of the axis length from the U tip at 135 degrees, used to find
        ' which side of the tip faces the origin.
        oMath.PolarPoint(uInitp.X, uInitp.Y, ScaledAxesLen / 4, 45 + 90, PlaneVertex1.X, PlaneVertex1.Y)
        'point central del UV

        'QUAD U
        oMath.Distance(GetWorkingPlanePoint(wucs1).X, GetWorkingPlanePoint(wucs1).Y, PlaneVertex1.X, PlaneVertex1.Y, d1)
        ' d1 is the origin's distance to the trial corner and d2 its distance to the U tip, both
        ' measured in plane coordinates from wucs1.
        oMath.Distance(GetWorkingPlanePoint(wucs1).X, GetWorkingPlanePoint(wucs1).Y, uInitp.X, uInitp.Y, d2)

        ' If the corner lies farther from the origin than the tip, the 135-degree offset points
        ' away from it. Both U corners are then rebuilt at -45 and 45 degrees and U_Sign becomes
        ' -1; otherwise the trial corner is kept and its partner is placed at 225 degrees.
        If d1 > d2 Then
            oMath.PolarPoint(uInitp.X, uInitp.Y, ScaledAxesLen / 4, -45, PlaneVertex1.X, PlaneVertex1.Y)
            oMath.PolarPoint(uInitp.X, uInitp.Y, ScaledAxesLen / 4, 45, PlaneVertex2.X, PlaneVertex2.Y)
            U_Sign = -1
        Else
            oMath.PolarPoint(uInitp.X, uInitp.Y, ScaledAxesLen / 4, 180 + 45, PlaneVertex2.X, PlaneVertex2.Y)     'point central del UV
        End If

        ' Same test for V: a trial corner at 225 degrees from the V tip is kept with a 315-degree
        ' partner. If it lies farther from the origin than the tip, corners at 45 and 135 degrees
        ' are used instead and V_Sign becomes -1.
        oMath.PolarPoint(wcuenta2.X, wcuenta2.Y, ScaledAxesLen / 4, 180 + 45, PlaneVertex3.X, PlaneVertex3.Y)   'punto sentido antihorario
        'QUAD V
        oMath.Distance(GetWorkingPlanePoint(wucs1).X, GetWorkingPlanePoint(wucs1).Y, PlaneVertex3.X, PlaneVertex3.Y, d1)
        oMath.Distance(GetWorkingPlanePoint(wucs1).X, GetWorkingPlanePoint(wucs1).Y, wcuenta2.X, wcuenta2.Y, d2)

        If d1 > d2 Then
            oMath.PolarPoint(wcuenta2.X, wcuenta2.Y, ScaledAxesLen / 4, 45, PlaneVertex3.X, PlaneVertex3.Y)
            oMath.PolarPoint(wcuenta2.X, wcuenta2.Y, ScaledAxesLen / 4, 45 + 90, PlaneVertex4.X, PlaneVertex4.Y)
            V_Sign = -1
        Else
            oMath.PolarPoint(wcuenta2.X, wcuenta2.Y, ScaledAxesLen / 4, 180 + 45 + 90, PlaneVertex4.X, PlaneVertex4.Y)
        End If

        'I remove the V, U coded symbols
        If CommandObjectManipulator Then
            If OptionOriginSymbolON = True Then OriginSymbol.Visible = False

            RemoveArrowAxis() 'Borrar el rastro de los ejes coordenado cuando se mueva el plano, pasando por la lista de	devdept

            Exit Sub
        End If

        If OptionOriginSymbolON = True Then OriginSymbol.Visible = False

        wp1 = New Point3D()
        wp2 = New Point3D()
        wp3 = New Point3D()
        wp4 = New Point3D()

        ' Corners and axis tips go back to world coordinates; tmpp3 is the world U tip and tmpp4
        ' the world V tip, used by both the arrows and the tip cache.
        wp1 = GetRealPlanePoint(PlaneVertex1)
        wp2 = GetRealPlanePoint(PlaneVertex2)
        wp3 = GetRealPlanePoint(PlaneVertex3)
        wp4 = GetRealPlanePoint(PlaneVertex4)
        'origen del plano es el centro de la cara donde se sitúa el plano XY

        tmpp3 = GetRealPlanePoint(uInitp)
        tmpp4 = GetRealPlanePoint(wcuenta2)

        wp2_WorldToScreen = WorldToScreen(tmpp4)

        wsp1 = New Point3D()
        wsp2 = New Point3D()
        wsp3 = New Point3D()
        wsp4 = New Point3D()
        wp3_WorldToScreen = New Point3D()
        wp4_WorldToScreen = New Point3D()

        wsp1 = WorldToScreen(tmpp4)
        wsp2 = WorldToScreen(tmpp3)

        wsp3 = WorldToScreen(wp1)
        wsp4 = WorldToScreen(wp2)
        wp3_WorldToScreen = WorldToScreen(wp3)
        wp4_WorldToScreen = WorldToScreen(wp4)

        wpu1 = New Point3D
        wpu1 = WorldToScreen(wucs1)

        LineWidthInPixel = 2
        TextSize = 10

        ' Without the origin symbol, each axis is drawn as a screen-space line from its tip to the
        ' projected UCS origin, with a translated label at the tip, plus a 3D arrow mesh.
        If OptionOriginSymbolON = False Then
            Dim axisFont As New System.Drawing.Font("Tahoma", 10.25)
            DrawLine(wsp2, wpu1, Drawing.Color.Red, LineWidthInPixel)
            DrawText(wsp2.X, wsp2.Y, g_oTranslator.GetText("U"), axisFont, Drawing.Color.Red, ContentAlignment.BottomLeft)
            DrawLine(wsp1, wpu1, Drawing.Color.Green, LineWidthInPixel)
            DrawText(wsp1.X, wsp1.Y, g_oTranslator.GetText("V"), axisFont, Drawing.Color.Green, ContentAlignment.BottomLeft)
            axisFont.Dispose()

            Dim newp1 As Point3D = New Point3D(UCS_X1, UCS_Y1, UCS_Z1)
            ' The U arrow mesh is rebuilt only when the U tip differs from the one cached in
            ' axisp1; otherwise the existing entity stays in Entities.
            If axisp1 <> tmpp3 Then
                If ArrowEntU IsNot Nothing Then
                    Entities.Remove(ArrowEntU)
                    ArrowEntU = Nothing
                End If

                Dim di As Double
                di = newp1.DistanceTo(tmpp3)
                ' Arrow sizes scale with its length di: the other sizes are di/75, di/15 and di/5,
                ' which gives 0.4, 2 and 6 for a 30-unit axis, with 16 slices.
                ArrowEntU = Mesh.CreateArrow(newp1, New Vector3D(newp1, tmpp3), di / 75, di, di / 15, di / 5, 16, Mesh.natureType.RichSmooth)
                ArrowEntU.ColorMethod = colorMethodType.byLayer
                ArrowEntU.Color = Drawing.Color.Red
                ArrowEntU.Selectable = False
                ArrowEntU.EntityData = New CustomData(ToDeleteDataString)   'To delete in DrawGrid()

                Entities.Add(ArrowEntU)
            End If
            ' The tip is cached whether or not a new arrow was made, so the next call compares
            ' against the latest position.
            axisp1 = tmpp3

            If axisp2 <> tmpp4 Then
                If ArrowEntV IsNot Nothing Then
                    Entities.Remove(ArrowEntV)
                    ArrowEntV = Nothing
                End If

                Dim di As Double
                di = newp1.DistanceTo(tmpp4)
                'vector cogido como referencia, la anchura del vector puede ser una ratio de modificacion
                ArrowEntV = Mesh.CreateArrow(newp1, New Vector3D(newp1, tmpp4), di / 75, di, di / 15, di / 5, 16, Mesh.natureType.RichSmooth)
                ArrowEntV.ColorMethod = colorMethodType.byLayer
                ArrowEntV.Color = Drawing.Color.Green
                ArrowEntV.Selectable = False
                ArrowEntV.EntityData = New CustomData(ToDeleteDataString)   'To delete in DrawGrid()

                Entities.Add(ArrowEntV)
            End If

            axisp2 = tmpp4

        Else


            ' With the origin symbol on, no lines are drawn. The symbol's transformation
            ' translates from the plane origin to UCS point 1 and rotates the world XY plane onto
            ' mPlane.
            Dim mt As Transformation = New Transformation
            mt.Translation(UCS_X1 - mPlane.Origin.X, UCS_Y1 - mPlane.Origin.Y, UCS_Z1 - mPlane.Origin.Z)

            Dim mr As Transformation = New Transformation
            mr.Rotation(devDept.Geometry.Plane.XY, mPlane)
            mt = mt * mr

            ' A negative sign flips the symbol 180 degrees about Y for U or about X for V,
            ' matching the quadrant that the corner tests chose.
            If U_Sign = -1 Then
                Dim mr1 As Transformation = New Transformation
                mr1.Rotation(oMath.DegreesToRadians(180), Vector3D.AxisY)
                mt = mt * mr1
            End If
            If V_Sign = -1 Then
                Dim mr1 As Transformation = New Transformation
                mr1.Rotation(oMath.DegreesToRadians(180), Vector3D.AxisX)
                mt = mt * mr1
            End If

            OriginSymbol.Transformation = mt

        End If

        Exit Sub

ErrorHandler:
        ' Errors are reported, and Resume Next continues at the statement after the failing one,
        ' so later drawing steps still run.
        ShowErrorMessage(Err.Description, "Sub " & "DrawUCSAxes", "DraftingViewportLayout.vb")

        Resume Next
    End Sub
    ''' <summary>
    ''' Returns the manipulator's change since it started, computed as the current transformation
    ''' times the inverse of the initial one. Both are cloned, so Invert works on a copy rather than
    ''' on the manipulator's own matrix.
    ''' </summary>
    Private Function ObjectManipulatorTransformation10() As Transformation
        '    DEPENDENCIES: <none>
        '      CATEGORIES: Drawing on screen
        '      INPUT/OUT: <none>
        'EXAMPLES/NOTES: <none>

        Dim t1 As Transformation = ObjectManipulator.Transformation.Clone
        Dim t2 As Transformation = ObjectManipulator.InitialTransformation.Clone

        t2.Invert()
        Return t1 * t2
    End Function
    ''' <summary>
    ''' Projects the first viewport's pixel (0,0) and its (Width,Height) corner onto mPlane. Under
    ''' On Error Resume Next, a failed projection leaves the freshly created Point3D in place
    ''' instead of raising.
    ''' </summary>
    Private Sub GetZoomBorder(ByRef MinPoint As Point3D, ByRef MaxPoint As Point3D)
        '   DEPENDENCIES: <none>
        '     CATEGORIES: Get region
        '      INPUT/OUT: <MinPoint> and <MaxPoint> of Working plane XY
        '            NOTE: <none>

        On Error Resume Next

        Dim vp As devDept.Eyeshot.Viewport = Viewports(0)
        Dim Rect As Rectangle = vp.GetBounds(vp)
        Dim MinP As New System.Drawing.Point
        Dim MaxP As New System.Drawing.Point


        MinP.X = 0
        MinP.Y = 0

        MinPoint = New Point3D()
        ScreenToPlane(MinP, mPlane, MinPoint)

        MaxP.X = Rect.Width
        MaxP.Y = Rect.Height

        MaxPoint = New Point3D()
        ScreenToPlane(MaxP, mPlane, MaxPoint)


    End Sub
    ''' <summary>
    ''' Rotates the origin so the U axis measures 0 degrees on screen. If V then measures 270
    ''' degrees within 0.001, mPlane is turned 180 degrees about its own Y axis.
    ''' </summary>
    Public Sub DoAxisParallelize()
        '   DEPENDENCIES: GetUVAngles,RotateOrigin
        '     CATEGORIES: <none>
        '      INPUT/OUT: <none>
        '            NOTE: <none>

        Dim AngleU, AngleV As Double

        On Error Resume Next

        GetUVAngles(AngleU, AngleV)

        ' An angle of exactly 0 means U is already aligned, so nothing changes.
        If AngleU = 0 Then Exit Sub
        RotateOrigin(-AngleU)

        ' Angles are measured again because RotateOrigin changed the projected axes.
        GetUVAngles(AngleU, AngleV)
        If Math.Abs(AngleV - 270) < 1.0E-03 Then

            '----- Rotate the MyPlane
            Dim mr As Transformation = New Transformation
            mr.Rotation(oMath.DegreesToRadians(180), mPlane.AxisY)
            mPlane.TransformBy(mr)
            ' After the rotation, the origin is set back to UCS point 1, then the axes and the
            ' quad outline are rebuilt.
            mPlane.Origin = New Point3D(UCS_X1, UCS_Y1, UCS_Z1)

            DrawUCSAxes()

            RemoveQuadPlane()
            AddQuadPlane()
            Invalidate()

        End If
    End Sub
    ''' <summary>
    ''' AngleU is the screen inclination of the line through the projected UCS points. AngleV steps
    ''' 100 plane units from point 1 at the in-plane U angle plus 90 degrees, projects that point to
    ''' screen, and measures its line back to point 1. The result shows how the perpendicular
    ''' appears in the current view.
    ''' </summary>
    Public Sub GetUVAngles(ByRef AngleU As Double, ByRef AngleV As Double)
        '   DEPENDENCIES: LineInclination,PolarPoint
        '     CATEGORIES: User-Ucs
        '      INPUT/OUT: <AngleU> and <AngleV>
        '    ERROR TRAP : Local

        On Error Resume Next


        Dim wp1, wp2 As Point3D, p2 As Point3D
        wp1 = New Point3D(UCS_X1, UCS_Y1, UCS_Z1)
        wp2 = New Point3D(UCS_X2, UCS_Y2, UCS_Z2)

        Dim sp1 As Point2D = WorldToScreen(wp1)
        Dim sp2 As Point2D = WorldToScreen(wp2)

        oMath.LineInclination(sp2.X, sp2.Y, sp1.X, sp1.Y, AngleU)

        Dim wcta1, wcta2 As Point3D
        wcta1 = GetWorkingPlanePoint(wp1)
        wcta2 = GetWorkingPlanePoint(wp2)
        Dim AngleU2 As Double

        oMath.LineInclination(wcta2.X, wcta2.Y, wcta1.X, wcta1.Y, AngleU2)
        oMath.PolarPoint(wcta1.X, wcta1.Y, 100, AngleU2 + 90, wcta2.X, wcta2.Y)

        p2 = GetRealPlanePoint(wcta2)  'desde esto consigo el nuevo viewsP2
        Dim ssp2 As Point2D
        ssp2 = WorldToScreen(p2)

        oMath.LineInclination(ssp2.X, ssp2.Y, sp1.X, sp1.Y, AngleV)

    End Sub
    ''' <summary>
    ''' Outlines a 100 by 100 square centred on MyPlane's origin, after applying any manipulator
    ''' change to a copy. mPlane is swapped for that copy while the corners are converted and
    ''' restored at the end, so the active workplane is unchanged afterwards.
    ''' </summary>
    Public Sub DrawPlane(ByVal MyPlane As Plane)
        Dim iLengthInPixel As Integer
        Dim wp1, wp2, wp3, wp4 As Point3D
        Dim sp1, sp2, sp3, sp4 As Point3D

        iLengthInPixel = 2

        sp1 = New Point3D()
        sp2 = New Point3D()
        sp3 = New Point3D()
        sp4 = New Point3D()

        If MyPlane Is Nothing Then
            Exit Sub
        End If

        Dim SavMyPlane As Plane, SavedPlane As Plane
        SavMyPlane = mPlane.Clone     'save active workplane
        SavedPlane = MyPlane.Clone    'save plane to manipulate

        If ObjectManipulator.Transformation IsNot Nothing Then  'if manipulator is on
            SavedPlane.TransformBy(ObjectManipulatorTransformation10())
        End If

        mPlane = SavedPlane          'change the global plane workplane
        Dim ModifWorkPlanePoint As Point3D = mPlane.Origin.Clone

        ' Example: an origin at plane coordinates (10,20) gives corners (-40,-30), (-40,70),
        ' (60,70) and (60,-30), joined in that order.
        wp1 = GetWorkingPlanePoint(New Point3D(ModifWorkPlanePoint.X, ModifWorkPlanePoint.Y, ModifWorkPlanePoint.Z))
        wp1.X = wp1.X - 50
        wp1.Y = wp1.Y - 50

        wp2 = New Point3D(wp1.X, wp1.Y, wp1.Z)
        wp2.Y = wp2.Y + 100

        wp3 = New Point3D(wp1.X, wp1.Y, wp1.Z)
        wp3.X = wp3.X + 100
        wp3.Y = wp3.Y + 100

        wp4 = New Point3D(wp1.X, wp1.Y, wp1.Z)
        wp4.X = wp4.X + 100

        sp1 = WorldToScreen(GetRealPlanePoint(wp1))
        sp2 = WorldToScreen(GetRealPlanePoint(wp2))
        sp3 = WorldToScreen(GetRealPlanePoint(wp3))
        sp4 = WorldToScreen(GetRealPlanePoint(wp4))

        DrawLine(sp1, sp2, Drawing.Color.DarkBlue, iLengthInPixel)
        DrawLine(sp2, sp3, Drawing.Color.DarkBlue, iLengthInPixel)
        DrawLine(sp3, sp4, Drawing.Color.DarkBlue, iLengthInPixel)
        DrawLine(sp4, sp1, Drawing.Color.DarkBlue, iLengthInPixel)

        mPlane = SavMyPlane          'return the global workplane
    End Sub

    ''' <summary>
    ''' Builds the same centred square as DrawPlane, but on mPlane and as a lasting Quad entity. It
    ''' uses half the current line weight, the current layer and the plane colour, and removes any
    ''' earlier quad first so only one exists.
    ''' </summary>
    Public Sub AddQuadPlane()

        Dim iLengthInPixel As Integer
        Dim wp1, wp2, wp3, wp4 As Point3D
        Dim sp1, sp2, sp3, sp4 As Point3D

        iLengthInPixel = 2

        sp1 = New Point3D()
        sp2 = New Point3D()
        sp3 = New Point3D()
        sp4 = New Point3D()


        On Error Resume Next
        ' Nothing is added while the quad outline is switched off.
        If Not bQuadPlaneOn Then Exit Sub

        RemoveQuadPlane()

        Dim ModifWorkPlanePoint As Point3D = mPlane.Origin.Clone

        wp1 = GetWorkingPlanePoint(New Point3D(ModifWorkPlanePoint.X, ModifWorkPlanePoint.Y, ModifWorkPlanePoint.Z))
        wp1.X = wp1.X - 50
        wp1.Y = wp1.Y - 50

        wp2 = New Point3D(wp1.X, wp1.Y, wp1.Z)
        wp2.Y = wp2.Y + 100

        wp3 = New Point3D(wp1.X, wp1.Y, wp1.Z)
        wp3.X = wp3.X + 100
        wp3.Y = wp3.Y + 100

        wp4 = New Point3D(wp1.X, wp1.Y, wp1.Z)
        wp4.X = wp4.X + 100

        wp1 = GetRealPlanePoint(wp1)
        wp2 = GetRealPlanePoint(wp2)
        wp3 = GetRealPlanePoint(wp3)
        wp4 = GetRealPlanePoint(wp4)

        mPlaneQuad = New devDept.Eyeshot.Entities.Quad(wp1, wp2, wp3, wp4)
        mPlaneQuad.LineWeightMethod = devDept.Eyeshot.Entities.colorMethodType.byEntity
        mPlaneQuad.LineWeight = m_CurrentLineWeight / 2
        mPlaneQuad.Selectable = False
        Entities.Add(mPlaneQuad, m_CurrentLayer, m_PlaneColor)
    End Sub
    ''' <summary>
    ''' Acts only while bQuadPlaneOn is set, which is why ToggleQuadPlane calls it before flipping
    ''' the flag.
    ''' </summary>
    Public Sub RemoveQuadPlane()

        On Error Resume Next
        If Not bQuadPlaneOn Then Exit Sub

        If mPlaneQuad IsNot Nothing Then
            Entities.Remove(mPlaneQuad)
            mPlaneQuad = Nothing
            Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Clearing axisp1 and axisp2 along with the arrows makes the next DrawUCSAxes treat both tips
    ''' as changed and rebuild both arrows.
    ''' </summary>
    Public Sub RemoveArrowAxis()

        On Error Resume Next


        If ArrowEntU Is Nothing = False Then
            Entities.Remove(ArrowEntU)
            ArrowEntU = Nothing
            axisp1 = Nothing
            Invalidate()
        End If

        If ArrowEntV Is Nothing = False Then
            Entities.Remove(ArrowEntV)
            ArrowEntV = Nothing
            axisp2 = Nothing
            Invalidate()
        End If

    End Sub

    ''' <summary>
    ''' Remove runs under the old flag and Add under the new one, so switching off removes the quad
    ''' and switching on creates it.
    ''' </summary>
    Public Sub ToggleQuadPlane()
        RemoveQuadPlane()
        bQuadPlaneOn = Not bQuadPlaneOn
        AddQuadPlane()
        Invalidate()

    End Sub
End Class
End Namespace
