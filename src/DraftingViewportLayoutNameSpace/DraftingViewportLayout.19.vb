' Implements three editing tools for the drafting viewport on its Eyeshot entity list, plus two
' helpers that extract path vertices. DoDuplicate clones the selected entities of the current
' layer and adds each copy shifted by its own bounding-box extent along the axis tied to the
' active plane. When Control is held, RemoveHoles extrudes the hole under the mouse through a
' selected solid or mesh and unites the pieces; otherwise it hands off to RemoveAllHoles, which
' caps or refills holes in each selected mesh or solid. The editing tools call PushUndo before the
' first change and PushLast after it, restart their scan of Entities after each addition, and
' remove the replaced originals only after the scan. Errors go to ShowErrorMessage, and execution
' resumes at the following statement.
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Graphics
Imports System.Math
Imports System.Collections.Generic
Imports System.Linq


Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout

#Region "Variables"

#End Region


#Region "Tools"

    '=Duplicate
    '================================================
    Public Function DoDuplicate() As Boolean
        ' Because the handler uses Resume Next, a failing statement is reported and skipped, and
        ' the function goes on with the remaining steps instead of stopping.
        On Error GoTo err_DoDuplicate
        Dim nSelNumb As Integer
        Dim oEnt As Entity
        Dim cLayerName As String
        Dim dDiffX() As Double
        Dim dDiffY() As Double
        Dim dDiffZ() As Double
        Dim aEnt() As Entity
        Dim nCount As Integer
        Dim min, max As Point3D

        ' The selected count sizes the work arrays. With nothing selected the function returns
        ' False before any undo state is pushed.
        nSelNumb = SelectedNumber()
        min = New Point3D
        max = New Point3D

        If nSelNumb = 0 Then
            DoDuplicate = False
            Exit Function
        End If

        'Mark this to allow UNDO.
        PushUndo()

        ' The arrays are sized for every selected entity, but only those on the current layer are
        ' filled. The ReDim Preserve after the loop trims aEnt to the number actually cloned, and
        ' the difference arrays are read only up to that same count.
        ReDim aEnt(nSelNumb - 1)
        ReDim dDiffX(nSelNumb - 1)
        ReDim dDiffY(nSelNumb - 1)
        ReDim dDiffZ(nSelNumb - 1)

        'FIRST MAKE ALL DUPLICATES.
        nSelNumb = 0
        ' Copies are collected in aEnt and added after this loop, so the list being enumerated
        ' does not grow while it is walked.
        For Each oEnt In Entities
            cLayerName = GetLayerName(oEnt)

            ' Only entities that are both selected and on m_CurrentLayer are duplicated. Selected
            ' entities on other layers keep their selection.
            If oEnt.Selected And cLayerName = m_CurrentLayer Then
                'ANALYSE THE ENTITY.
                aEnt(nSelNumb) = oEnt.Clone
                ' The original is measured rather than the clone; the two are identical before
                ' translation. The code reads min and max right after this call as the entity's
                ' box corners.
                ComputeBoundingBox(oEnt, min, max)

                'UNSELECT THE ENTITY SO ONLY NEW ENTITY WILL BE SELECTED
                'AFTER DUPLICATE.
                oEnt.Selected = False

                'BUILD THE ARRAY OF DIFFERENCES.
                If nSelNumb = 0 Then
                    'If info are requested for the first element in the buffer, these
                    'values will be used as they are (instead of searching for MIN MAX by
                    'running all elements).
                    dDiffX(nSelNumb) = max.X - min.X
                    dDiffY(nSelNumb) = max.Y - min.Y
                    dDiffZ(nSelNumb) = max.Z - min.Z
                Else
                    'If info are requested for subsequent elements then we add
                    'the data to the ones already available.
                    If dDiffX(nSelNumb) < max.X - min.X Then
                        ' Each index is visited once, so a slot other than the first still holds
                        ' its initial 0 here and any positive extent is stored. For example, a box
                        ' from X=2 to X=7 gives dDiffX = 5.
                        dDiffX(nSelNumb) = max.X - min.X
                    End If

                    If dDiffY(nSelNumb) < max.Y - min.Y Then
                        dDiffY(nSelNumb) = max.Y - min.Y
                    End If

                    If dDiffZ(nSelNumb) < max.Z - min.Z Then
                        dDiffZ(nSelNumb) = max.Z - min.Z
                    End If
                End If

                'COUNT HOW MANY DUPLICATES WERE MADE.
                nSelNumb = nSelNumb + 1
                ' The return becomes True as soon as one entity is cloned, and bIsChanged is
                ' raised along with it.
                DoDuplicate = True
                bIsChanged = True
            End If
        Next

        ' Trims aEnt to the clone count. If no entity matched, ReDim to -1 gives an empty array,
        ' the next loop adds nothing, and the result stays False.
        ReDim Preserve aEnt(nSelNumb - 1)

        'NOW BUILD THE RETURN ARRAY.
        nSelNumb = 0
        nCount = Entities.Count

        ' Clones and difference slots share the index nSelNumb, so each copy moves by its own
        ' original's extent, not by a common offset.
        For Each oEnt In aEnt
            'TRANSLATE THE PREVIOUS BUFFER AND COPY IT INTO THE RETURN BUFFER.
            'Translate the selected item.
            If mPlane = Plane.XY Then
                ' On the XY plane the copy moves along Z by its own height, which stacks it
                ' directly on the original. For example, a solid spanning Z 0 to 5 lands at Z 5 to
                ' 10.
                oEnt.Translate(0.0, 0.0, dDiffZ(nSelNumb))
            ElseIf mPlane = Plane.YZ Then
                ' The YZ and ZX planes shift along X and Y respectively, the axis that does not
                ' lie in that plane.
                oEnt.Translate(dDiffX(nSelNumb), 0.0, 0.0)
            ElseIf mPlane = Plane.ZX Then
                oEnt.Translate(0.0, dDiffY(nSelNumb), 0.0)
            Else
                ' Any other plane falls back to the Z shift used for XY.
                oEnt.Translate(0.0, 0.0, dDiffZ(nSelNumb))
            End If
            'LINE WEIGHT OF DUPLICATES.
            oEnt.LineWeight = m_CurrentLineWeight
            oEnt.LineWeightMethod = colorMethodType.byLayer
            ' Solid, surface and mesh copies get m_CurrentSolidColor, and every other entity type
            ' gets m_CurrentColor. Both are added on m_CurrentLayer, the layer the originals were
            ' filtered on.
            If TypeOf oEnt Is Solid Or TypeOf oEnt Is Surface Or TypeOf oEnt Is Mesh Then 'IF THE ITEM IS A SOLID OR A MESH THEN COLOR IT WITH A NEW COLOR.
                Entities.Add(oEnt, m_CurrentLayer, m_CurrentSolidColor)
            Else
                Entities.Add(oEnt, m_CurrentLayer, m_CurrentColor)
            End If

            nSelNumb = nSelNumb + 1
        Next
        Invalidate()

        'Mark this to allow REDO.
        PushLast()

        ClearAll()

        Exit Function
err_DoDuplicate:
        ShowErrorMessage(Err.Description, "Function DoDuplicate", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Projects each path vertex to screen coordinates. The output arrays are 1-based: they get
    ''' Count+1 slots, slot 0 stays 0, and vertex k goes to index k+1. The return is the vertex
    ''' count, which also serves as the top filled index; an empty path returns 0 with single-slot
    ''' arrays.
    ''' </summary>
    Private Function GetLinearPathXYToScreen(ByVal MyLinearPath As LinearPath, ByRef xV() As Double, ByRef yV() As Double) As Integer
        Dim i As Integer
        Dim myX, myY, myZ As Double
        Dim nXScreen As Point2D
        Dim nPoint As Point3D
        On Error GoTo err_GetLinearPathXYToScreen
        ' A single nPoint is refilled for every vertex before it is projected.
        nPoint = New Point3D
        ReDim xV(MyLinearPath.Vertices.Count)
        ReDim yV(MyLinearPath.Vertices.Count)


        For i = 1 To MyLinearPath.Vertices.Count
            myX = MyLinearPath.Vertices(i - 1).X
            myY = MyLinearPath.Vertices(i - 1).Y
            myZ = MyLinearPath.Vertices(i - 1).Z
            nPoint.X = myX
            nPoint.Y = myY
            nPoint.Z = myZ
            ' WorldToScreen maps through the current view, so the result depends on zoom, pan and
            ' rotation at the time of the call.
            nXScreen = WorldToScreen(nPoint)

            xV(i) = nXScreen.X
            yV(i) = nXScreen.Y
        Next
        GetLinearPathXYToScreen = MyLinearPath.Vertices.Count
        Exit Function
err_GetLinearPathXYToScreen:
        ShowErrorMessage(Err.Description, "Function GetLinearPathXYToScreen", "DraftingViewportLayout.vb")
        Resume Next
    End Function


    ''' <summary>
    ''' Returns the path's vertices in working-plane coordinates, in 1-based arrays sized Count+1
    ''' with slot 0 unused, the same layout as GetLinearPathXYToScreen. For the named planes the
    ''' world axes are rotated cyclically so the plane's two axes come first and its normal last. On
    ''' YZ a vertex (1,2,3) becomes x=2, y=3, z=1, and on ZX it becomes x=3, y=1, z=2. Any other
    ''' plane hands the raw coordinates to GetWorkingPlaneXYZ for conversion.
    ''' </summary>
    Private Function GetLinearPathWorkingPlaneXYZ(ByVal MyLinearPath As LinearPath, ByRef xV() As Double, ByRef yV() As Double, ByRef zV() As Double) As Integer
        Dim i As Integer
        On Error GoTo err_GetLinearPathWorkingPlaneXYZ
        ReDim xV(MyLinearPath.Vertices.Count)
        ReDim yV(MyLinearPath.Vertices.Count)
        ReDim zV(MyLinearPath.Vertices.Count)

        For i = 1 To MyLinearPath.Vertices.Count

            If mPlane = Plane.XY Then
                xV(i) = MyLinearPath.Vertices(i - 1).X
                yV(i) = MyLinearPath.Vertices(i - 1).Y
                zV(i) = MyLinearPath.Vertices(i - 1).Z
            ElseIf mPlane = Plane.YZ Then
                xV(i) = MyLinearPath.Vertices(i - 1).Y
                yV(i) = MyLinearPath.Vertices(i - 1).Z
                zV(i) = MyLinearPath.Vertices(i - 1).X
            ElseIf mPlane = Plane.ZX Then
                xV(i) = MyLinearPath.Vertices(i - 1).Z
                yV(i) = MyLinearPath.Vertices(i - 1).X
                zV(i) = MyLinearPath.Vertices(i - 1).Y
            Else
                xV(i) = MyLinearPath.Vertices(i - 1).X
                yV(i) = MyLinearPath.Vertices(i - 1).Y
                zV(i) = MyLinearPath.Vertices(i - 1).Z

                GetWorkingPlaneXYZ(xV(i), yV(i), zV(i))
            End If

        Next
        GetLinearPathWorkingPlaneXYZ = MyLinearPath.Vertices.Count
        Exit Function
err_GetLinearPathWorkingPlaneXYZ:
        ShowErrorMessage(Err.Description, "Function GetLinearPathWorkingPlaneXYZ", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    '=RemoveHoles
    '================================================================================
    Function RemoveHoles() As Boolean
        ' Without Control, RemoveAllHoles handles every hole of the selection. With Control, only
        ' holes that contain the mouse position are handled: each is rebuilt as a profile,
        ' extruded through the entity, and united with it. Inside the body, the bare name
        ' RemoveHoles is the return variable, which also tracks whether undo state has been
        ' pushed.
        On Error GoTo err_RemoveHoles

        ' ModifierKeys must equal Control exactly, so Control together with Shift or Alt takes the
        ' RemoveAllHoles path.
        If ModifierKeys <> Keys.Control Then
            Return RemoveAllHoles()
        Else

            Dim oEnt() As Entity = Nothing
            Dim nSelNumb As Integer
            Dim oMesh As Mesh
            Dim oSolid As Solid
            Dim nPortion As Integer
            Dim nFace, index As Integer
            Dim oCompositeCurve As CompositeCurve
            Dim mPlaneOld As Plane
            Dim listPts As List(Of Point3D) = Nothing
            Dim listCrv As New List(Of ICurve)
            Dim Circles() As Solid = Nothing
            Dim PunchArea As Double
            Dim CylIntersect() As Solid = Nothing
            Dim nSpace As Integer
            Dim Space As Integer
            Dim Step1 As Integer
            Dim ptPlane As Point3D = Nothing
            Dim ptCenter As Point3D
            Dim myVector As Vector3D
            Dim nRegMax As Integer
            Dim nPassLoop As Integer
            Dim lX, lY, lZ As Double
            Dim xV() As Double = Nothing
            Dim yV() As Double = Nothing
            Dim zV() As Double = Nothing
            Dim bIsNotSuccesfull As Boolean
            Dim aoWorkingSolid() As Solid.Portion
            Dim aoPlanarSurface As Surface

' The scan restarts here after each replacement because new solids have been added to Entities.
' Processed originals were deselected, so the restart skips them.
StartAgain:
            If Entities IsNot Nothing Then
                For Each oEnt0 As Entity In Entities

                    If oEnt0.Selected Then 'IF IS SELECTED
                        '============================================================================================================================
                        If TypeOf oEnt0 Is Mesh Then
                            ' The mesh is converted and the result cloned, so the hole search
                            ' works on a copy and not on the entity in the list.
                            oMesh = oEnt0

                            '============================================================================================================================
                            'SEARCHING FOR MESH COMPOSED BY RING CURVE AND PLANAR SURFACES.
                            oSolid = oMesh.ConvertToSolid.Clone

                        ElseIf TypeOf oEnt0 Is Solid Then
                            'SEARCHING FOR SOLID COMPOSED BY RING CURVE AND PLANAR SURFACES.
                            oSolid = CType(oEnt0, Solid).Clone
                        Else
                            oSolid = Nothing
                        End If

                        If oSolid IsNot Nothing Then

                            ' Only solids with more than three portions are searched. Those with
                            ' three or fewer are left as they are.
                            If oSolid.Portions.Count > 3 Then
                                'ReDim the array.
                                ReDim aoWorkingSolid(0)
                                nSpace = 0
                                CylIntersect = Nothing
                                bIsNotSuccesfull = False

                                ' nRegMax controls the loop. It starts at 1 so the loop is
                                ' entered, then becomes the vertex count of portion 0's outer
                                ' profile. From portion 2 on, each portion's face count is
                                ' subtracted until the counter reaches 0 or the portions run out.
                                ' For example, a 4-vertex profile and a portion 2 with 4 faces
                                ' stop the loop after portion 2. Only portions 0 and 1 are
                                ' searched for holes.
                                nRegMax = 1
                                nPortion = 0

                                'Do the do.
                                Do Until nRegMax = 0
                                    If nPortion <= 1 Then

                                        ' GetFace, called next, writes face 0 of the current
                                        ' portion into lpProfile and lpHole. The code then uses
                                        ' lpProfile as the outer loop and each lpHole entry as an
                                        ' inner loop.
                                        Dim lpProfile As New LinearPath(New Point3D() {})
                                        Dim lpHole(0) As LinearPath

                                        'Get the face of this portion.
                                        oSolid.Portions(nPortion).GetFace(0, lpProfile, lpHole)

                                        For nFace = 0 To lpHole.Length - 1
                                            If lpHole(nFace) IsNot Nothing Then

                                                ' A loop needs at least three vertices, because the
                                                ' temporary plane is built from its first three
                                                ' points. Shorter loops are skipped.
                                                If lpHole(nFace).Vertices.Count() >= 3 Then

                                                    '======================================
                                                    'Capture the original PLANE and store it.
                                                    mPlaneOld = mPlane

                                                    'Take the plane of the hole.
                                                    Me.mPlane = New Plane(lpHole(nFace).Vertices(0), lpHole(nFace).Vertices(1), lpHole(nFace).Vertices(2))

                                                    ' The mouse position is projected onto the hole's
                                                    ' own plane and then turned into that plane's 2D
                                                    ' working coordinates, matching the hole's vertex
                                                    ' arrays filled next. This works only because mPlane
                                                    ' is swapped to the hole plane here; it is restored
                                                    ' after the hole is processed.
                                                    Me.ScreenToPlane(mouseLocation, mPlane, ptPlane)
                                                    ptCenter = GetWorkingPlanePoint(ptPlane)

                                                    ' A positive count means xV, yV and zV now hold the
                                                    ' hole's working-plane coordinates from index 1.
                                                    If GetLinearPathWorkingPlaneXYZ(lpHole(nFace), xV, yV, zV) > 0 Then
                                                        'Get the AREA.
                                                        Call oMath.VerticesArea(xV, yV, PunchArea)

                                                        'Get the POINT-IN-POLYGON SIMPLE.
                                                        If oMath.PointInVertices(ptCenter.X, ptCenter.Y, xV, yV, 0.0, 0.0, 0.0, 0.0) And Not PunchArea = 0 Then
                                                            'IF THE PUNCHING AREA IS A HOLE, rebuild it.
                                                            listCrv.Clear()
                                                            ' A hole is used only if the mouse lies inside it
                                                            ' and its area is non-zero. Its points are mapped
                                                            ' back to world space with GetRealPlanePoint and
                                                            ' joined into one composite curve on the hole plane.
                                                            listPts = New List(Of Point3D)
                                                            listPts.Clear()

                                                            ' Starts at 1 because index 0 of the vertex arrays
                                                            ' is unused.
                                                            For index = 1 To UBound(xV, 1)
                                                                listPts.Add(GetRealPlanePoint(New Point3D(xV(index), yV(index), zV(index))))
                                                            Next
                                                            oCompositeCurve = GetCompositeCurve(listPts, mPlane)

                                                            '=========================================================================================================================
                                                            'Extrude a cylinder through the entity.
                                                            lX = 0
                                                            lY = 0
                                                            ' The extrusion length is the entity's full Z
                                                            ' extent. It is taken as the local Z of the hole
                                                            ' plane and passed to GetRealVector to get the world
                                                            ' direction.
                                                            lZ = oEnt0.BoxMax.Z - oEnt0.BoxMin.Z 'MAKE OVERLAP THE entity ABOVE AND BE SURE TO EXTRUDE THROUGH THE ENTITY.

                                                            'Get the real VECTOR of the extrusion.
                                                            myVector = GetRealVector(lX, lY, lZ)

                                                            '=========================================================================================================================
                                                            'Extrude the profile and store it for the SOLID UNION.
                                                            nSpace += 1
                                                            ' CylIntersect grows by one slot per accepted hole,
                                                            ' and nSpace counts them. bIsNotSuccesfull records
                                                            ' that at least one extrusion was built.
                                                            ReDim Preserve CylIntersect(nSpace - 1)
                                                            CylIntersect(nSpace - 1) = SolidExtrudeClose(oCompositeCurve, listCrv, myVector)

                                                            bIsNotSuccesfull = True
                                                        End If
                                                    End If

                                                    'Replace the original PLANE PREVIOUSLY IN USE.
                                                    mPlane = mPlaneOld
                                                End If
                                            End If
                                        Next

                                        'Move away from CreatePlanar method due to the inversion due to CreatePlanar.
                                        'SURFACE
                                        aoPlanarSurface = SurfaceCreatePlanar(lpProfile)

                                        'Then assign the solid to the working array.
                                        aoWorkingSolid(nPortion) = aoPlanarSurface.ConvertToSolid(1.0, 0.0).Portions(0)
                                        ' Portion 0's outer-profile vertex count seeds nRegMax.
                                        ' Portion 1 is rebuilt but leaves the counter unchanged.
                                        If nPortion = 0 Then
                                            nRegMax = lpProfile.Vertices.Length
                                        End If
                                    Else

                                        ' Running out of portions ends the loop even if nRegMax is
                                        ' still above zero.
                                        If oSolid.Portions.Count <= nPortion Then Exit Do
                                        aoWorkingSolid(nPortion) = oSolid.Portions(nPortion)

                                        nRegMax = nRegMax - oSolid.Portions(nPortion).Faces.Count

                                        ' The counter is clamped so that subtracting past zero
                                        ' still ends the loop.
                                        If nRegMax < 0 Then
                                            nRegMax = 0
                                        End If

                                    End If

                                    ' The array grows by one slot only when another pass will run.
                                    If nRegMax <> 0 Then
                                        nPortion += 1
                                        ReDim Preserve aoWorkingSolid(nPortion)
                                    End If
                                    'Loop until done.
                                Loop

                                ' Deselecting before any restart keeps the next scan from
                                ' processing this entity again.
                                oEnt0.Selected = False

                                If bIsNotSuccesfull Then
                                    '=======================================================================================================================
                                    'Clear the storing array and then do an union of cheese portions if any.
                                    Dim aSel() As Solid = Nothing
                                    ' aSel always starts with the whole solid. With one extrusion,
                                    ' that extrusion is added; with several, only the pairwise
                                    ' intersections of extrusions are added. Each pair is visited
                                    ' once, so 3 extrusions give the pairs (1,2), (1,3) and (2,3).
                                    nPassLoop = 1
                                    ReDim aSel(nPassLoop - 1)

                                    aSel(0) = oSolid

                                    Dim Summation() As Solid

                                    If nSpace <> 0 Then
                                        If nSpace = 1 Then
                                            nPassLoop = nPassLoop + 1
                                            ReDim Preserve aSel(nPassLoop - 1)

                                            aSel(nPassLoop - 1) = CylIntersect(0)

                                        Else
                                            For Space = 1 To nSpace - 1

                                                For Step1 = (Space + 1) To nSpace

                                                    'Calc the intersection, working cylinder by cylinder.
                                                    Circles = Solid.Intersection(CylIntersect(Space - 1), CylIntersect(Step1 - 1))

                                                    ' When Intersection returns Nothing for a pair, that
                                                    ' pair adds nothing to aSel.
                                                    If Circles IsNot Nothing Then
                                                        For PassSpace As Integer = 1 To Circles.Count
                                                            nPassLoop += 1
                                                            ReDim Preserve aSel(nPassLoop - 1)
                                                            aSel(nPassLoop - 1) = Circles(PassSpace - 1)

                                                        Next PassSpace
                                                    End If
                                                Next Step1
                                            Next Space
                                        End If
                                    End If

                                    'New then unite all.
                                    Summation = Solid.Union(aSel)

                                    ' If Union returns Nothing, the entity stays deselected and
                                    ' unchanged, and the scan still restarts below.
                                    If Summation IsNot Nothing Then
                                        ' RemoveHoles is the return variable here, so PushUndo
                                        ' runs only before the first replacement.
                                        If Not RemoveHoles Then
                                            'Mark this to allow UNDO.
                                            PushUndo()
                                            RemoveHoles = True
                                        End If

                                        ' Originals are only recorded here and removed after the
                                        ' scan, so the list being walked is not shortened
                                        ' mid-scan.
                                        nSelNumb += 1
                                        ReDim Preserve oEnt(nSelNumb - 1)
                                        oEnt(nSelNumb - 1) = oEnt0

                                        For PassNew As Integer = 1 To Summation.Count
                                            'New line weight must be assigned to solid
                                            Summation(PassNew - 1).LineWeight = m_CurrentLineWeight
                                            Summation(PassNew - 1).LineWeightMethod = colorMethodType.byLayer

                                            'Add the solid.
                                            Entities.Add(CType(Summation(PassNew - 1), Entity), m_CurrentLayer, m_CurrentSolidColor)
                                        Next PassNew

                                    End If
                                    ' Entities has just grown, so the enumeration is abandoned and
                                    ' started again from the top.
                                    GoTo StartAgain
                                End If

                            End If

                        End If

                    End If
                Next
            End If

            Invalidate()

            'Mark this to allow REDO.
            If RemoveHoles Then
                ' Regen, removal of the originals and the redo mark happen only when at least one
                ' entity was replaced.
                Entities.Regen()

                bIsChanged = True

                'REmove old entities replaced.
                For i As Integer = 1 To nSelNumb
                    ' oEnt holds the nSelNumb replaced originals in order, so this removes exactly
                    ' those entities.
                    Me.Entities.Remove(oEnt(i - 1))
                Next i

                PushLast()
            End If

            'Clear the selection set
            Entities.ClearSelection()

            Invalidate()

        End If

        Exit Function
err_RemoveHoles:
        ShowErrorMessage(Err.Description, "Function RemoveHoles", "DraftingViewportLayout.vb")
        Resume Next
    End Function


    '=RemoveAllHoles
    '================================================================================
    Function RemoveAllHoles() As Boolean
        ' Fills holes in each selected mesh or solid, with a different method for each case.
        ' Meshes go through FillMeshHoles. Single-portion solids get planar caps over each group
        ' of equal-Z vertices. Solids with more than three portions get portions 0 and 1 rebuilt
        ' without their holes. Each replacement deselects the original, adds the new entity,
        ' records the original for removal after the scan, and restarts the scan; the return is
        ' True when anything changed.
        On Error GoTo err_RemoveAllHoles
        Dim oEnt() As Entity = Nothing
        Dim nSelNumb As Integer
        Dim oMesh As Mesh
        Dim bEliminated As Boolean
        Dim oSolid As Solid = Nothing
        Dim nPortion As Integer
        Dim nRegMax As Integer
        Dim oExtrudeSolid() As Solid.Portion

StartAgain:
        If Entities IsNot Nothing Then
            For Each oEnt0 As Entity In Entities
                ' bEliminated is reset for each entity. It later decides between rebuilding
                ' portions and the edge-based path.
                bEliminated = False
                If oEnt0.Selected Then
                    If TypeOf oEnt0 Is Mesh Then
                        oMesh = oEnt0
                        '============================================================================================================================
                        'SEARCHING FOR MESH COMPOSED BY RING CURVE AND PLANAR SURFACES.
                        oSolid = Nothing
                        ' A Nothing result leaves the mesh untouched and selected, and the scan
                        ' continues with the next entity.
                        Dim meshNoHoles As Mesh = Me.FillMeshHoles(oMesh)

                        If meshNoHoles IsNot Nothing Then

                            'Mark this to allow UNDO.
                            If Not RemoveAllHoles Then
                                PushUndo()
                            End If
                            ' The flag is set after the check, so later replacements skip
                            ' PushUndo.
                            RemoveAllHoles = True

                            nSelNumb += 1
                            ReDim Preserve oEnt(nSelNumb - 1)
                            oEnt(nSelNumb - 1) = oEnt0

                            oEnt0.Selected = False
                            Entities.Add(meshNoHoles, m_CurrentLayer, m_CurrentSolidColor)
                            oSolid = Nothing
                            ' The filled mesh was just added to Entities, so the scan restarts.
                            ' The original is deselected and is not met again.
                            GoTo StartAgain

                        End If

                    ElseIf TypeOf oEnt0 Is Solid Then
                        'SEARCHING FOR SOLID COMPOSED BY RING CURVE AND PLANAR SURFACES.
                        oSolid = CType(oEnt0, Solid).Clone
                    Else
                        oSolid = Nothing
                    End If

                    If oSolid IsNot Nothing Then

                        ' Solids with exactly one portion are capped group by group. Others go to
                        ' the multi-portion branch below.
                        If oSolid.Portions.Count = 1 Then 'IF THE SOLID HAS JUST ONE REGION.

                            ' EdgeArray marks each vertex of portion 0 once it has been assigned
                            ' to a section, with one flag per vertex.
                            Dim EdgeArray(oSolid.Portions(0).Vertices.Length - 1) As Boolean
                            Dim oCrv3D As Point3D()
                            Dim oLine As LinearPath
                            Dim Zsearch As Double
                            Dim SearchCount As Integer

                            'Collection of open section.
                            Dim oSectionCollection As New List(Of Point3D())

                            ' Each pass takes the Z of the first unmarked vertex, using
                            ' Double.MaxValue as the not-yet-set marker. It then collects, in
                            ' vertex order, every unmarked vertex whose Z equals it exactly. For
                            ' example, four vertices at Z=0 and four at Z=10 give two sections of
                            ' four points. The loop ends on the pass that finds every vertex
                            ' already marked, so an empty vertex array yields no sections.
                            Do
                                SearchCount = 0
                                Zsearch = Double.MaxValue
                                oCrv3D = Nothing

                                For i As Integer = 1 To oSolid.Portions(0).Vertices.Length

                                    If Not EdgeArray(i - 1) Then

                                        If Zsearch = Double.MaxValue Then
                                            Zsearch = oSolid.Portions(0).Vertices(i - 1).Z
                                        End If

                                        If oSolid.Portions(0).Vertices(i - 1).Z = Zsearch Then

                                            If oCrv3D Is Nothing Then
                                                ReDim oCrv3D(0)
                                            Else
                                                ReDim Preserve oCrv3D(oCrv3D.Length)
                                            End If
                                            oCrv3D(oCrv3D.Length - 1) = oSolid.Portions(0).Vertices(i - 1)

                                            EdgeArray(i - 1) = True
                                        End If
                                    Else
                                        SearchCount += 1
                                    End If
                                Next

                                ' SearchCount counts vertices that were marked before this pass. A
                                ' count below the total means this pass collected a new section.
                                If SearchCount <> oSolid.Portions(0).Vertices.Length Then
                                    oSectionCollection.Add(oCrv3D)
                                Else
                                    Exit Do
                                End If
                            Loop

                            If oSectionCollection.Count <> 0 Then
                                ' Caps are added to a clone, so the solid in the list stays intact
                                ' until it is removed after the scan.
                                Dim oNewSod As Solid = oSolid.Clone

                                For j As Integer = 1 To oSectionCollection.Count
                                    oCrv3D = oSectionCollection(j - 1)
                                    ' Each section is closed by appending its first point unless
                                    ' it already ends there, so a 4-point section becomes a
                                    ' 5-point closed path.
                                    If oCrv3D(oCrv3D.Length - 1) <> oCrv3D(0) Then
                                        ReDim Preserve oCrv3D(oCrv3D.Length)
                                        oCrv3D(oCrv3D.Length - 1) = oCrv3D(0)
                                    End If
                                    oLine = New LinearPath(oCrv3D)

                                    Dim NewPlanarSurface As Surface = SurfaceCreatePlanar(oLine)
                                    ' Each cap is a planar surface converted to a solid, and that
                                    ' solid's first portion is appended to the new solid.
                                    oNewSod.Portions.Add(NewPlanarSurface.ConvertToSolid(1.0, 0.0).Portions(0))
                                Next

                                oEnt0.Selected = False

                                If oNewSod IsNot Nothing Then

                                    'Mark this to allow UNDO.
                                    If Not RemoveAllHoles Then
                                        PushUndo()
                                    End If

                                    nSelNumb += 1
                                    ReDim Preserve oEnt(nSelNumb - 1)
                                    oEnt(nSelNumb - 1) = oEnt0

                                    'New line weight must be assigned to solid
                                    oNewSod.LineWeight = m_CurrentLineWeight
                                    oNewSod.LineWeightMethod = colorMethodType.byLayer
                                    oNewSod.Selected = False

                                    Entities.Add(oNewSod, m_CurrentLayer, m_CurrentSolidColor)
                                    RemoveAllHoles = True
                                    GoTo StartAgain
                                End If
                            End If
                        Else
                            '=========================================================================================================================
                            If oSolid.Portions.Count > 3 Then
                                ' Only solids with more than three portions reach this rebuild.
                                ' Solids with two or three portions pass through unchanged.
                                ReDim oExtrudeSolid(0)
                                nRegMax = 1
                                nPortion = 0

                                ' Uses the same counter scheme as RemoveHoles. The vertex count of
                                ' portion 0's outer profile, reduced by the face counts of
                                ' portions from 2 on, ends the loop at zero or when the portions
                                ' run out.
                                Do Until nRegMax = 0
                                    If nPortion <= 1 Then
                                        Dim lp As New LinearPath(New Point3D() {})
                                        Dim lpHole(0) As LinearPath

                                        oSolid.Portions(nPortion).GetFace(0, lp, lpHole)

                                        ' A non-empty hole array on face 0 of portion 0 or 1 marks
                                        ' the solid for rebuilding.
                                        If lpHole IsNot Nothing Then
                                            If lpHole.Length <> 0 Then
                                                bEliminated = True
                                            End If
                                        End If

                                        ' The planar surface is built from the outer profile
                                        ' alone, so the rebuilt portion has no hole.
                                        Dim aoBottom As Surface = SurfaceCreatePlanar(lp)

                                        oExtrudeSolid(nPortion) = aoBottom.ConvertToSolid(1.0, 0.0).Portions(0)

                                        If nPortion = 0 Then
                                            nRegMax = lp.Vertices.Length
                                        End If
                                    Else
                                        If oSolid.Portions.Count <= nPortion Then Exit Do
                                        oExtrudeSolid(nPortion) = oSolid.Portions(nPortion)
                                        nRegMax = nRegMax - oSolid.Portions(nPortion).Faces.Count

                                        If nRegMax < 0 Then
                                            nRegMax = 0
                                        End If
                                    End If

                                    If nRegMax <> 0 Then
                                        nPortion += 1
                                        ReDim Preserve oExtrudeSolid(nPortion)
                                    End If
                                Loop
                                '============================================================================================================================

                                If bEliminated Then
                                    ' The new closed B-rep keeps the original's texture mapping.
                                    ' It is built from rebuilt portions 0 and 1 plus the later
                                    ' portions copied up to where the loop stopped.
                                    Dim oRecoveredBrep As New Solid(Solid.brepType.closed, oSolid.TextureMapping, oExtrudeSolid)
                                    oEnt0.Selected = False
                                    If oRecoveredBrep IsNot Nothing Then

                                        'Mark this to allow UNDO.
                                        If Not RemoveAllHoles Then
                                            PushUndo()
                                        End If

                                        nSelNumb += 1
                                        ReDim Preserve oEnt(nSelNumb - 1)
                                        oEnt(nSelNumb - 1) = oEnt0

                                        'New line weight must be assigned to solid
                                        oRecoveredBrep.LineWeight = m_CurrentLineWeight
                                        oRecoveredBrep.LineWeightMethod = colorMethodType.byLayer

                                        Entities.Add(oRecoveredBrep, m_CurrentLayer, m_CurrentSolidColor)
                                        RemoveAllHoles = True

                                        GoTo StartAgain
                                    End If
                                Else
                                    ' Without detected holes, the solid goes to GetSingleEdges and
                                    ' then, if that returns True, to EdgesToSurface; a True from
                                    ' EdgesToSurface makes the function return True. This path
                                    ' records no original for removal and does not restart the
                                    ' scan.
                                    If GetSingleEdges(oSolid) Then
                                        If EdgesToSurface() = True Then
                                            RemoveAllHoles = True
                                        End If

                                    End If
                                End If
                            End If

                        End If
                    End If

                End If

            Next
        End If

        Invalidate()

        'Mark this to allow REDO.
        If RemoveAllHoles Then
            ' Regen, the bIsChanged flag, removal of originals and the redo mark happen only when
            ' at least one entity changed.
            Entities.Regen()

            bIsChanged = True

            'REmove old entities replaced.
            For i As Integer = 1 To nSelNumb
                ' Originals are removed only now, after the scan, in the order they were recorded.
                Me.Entities.Remove(oEnt(i - 1))
            Next i

            PushLast()
        End If

        'Clear the selection set
        Entities.ClearSelection()

        Invalidate()

        Exit Function
err_RemoveAllHoles:
        ShowErrorMessage(Err.Description, "Function RemoveAllHoles", "DraftingViewportLayout.vb")
        Resume Next
    End Function


#End Region

End Class
End Namespace
