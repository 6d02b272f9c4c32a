' Trims or extends two selected lines or arcs so that they meet, and chooses an arc-fillet routine
' from the selection count. DoFillet reads endpoints and centers through GetWorkingPlanePoint and
' finds where the pair meets. It converts the rebuilt geometry back with GetRealPlanePoint or
' GetRealPlaneLine, then adds it on the current layer and color. The selected originals are
' deleted and replaced by new Line or Arc objects rather than edited in place. DoArcFillet picks
' the two-entity or many-entity fillet routine depending on how many entities are selected.
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout

    ''' <summary>
    ''' bSelect is copied to Selected on every replacement entity, so the caller decides whether the
    ''' result stays selected. Exactly two entities must be selected, and both must be on the
    ''' current layer.
    ''' </summary>
    Public Sub DoFillet(ByVal bSelect As Boolean)

        'Select arcs/lines to fillet
        Dim lC1 As Integer
        Dim P1 As Point3D = New Point3D
        Dim P2 As Point3D = New Point3D
        Dim p3 As Point3D = New Point3D
        Dim p4 As Point3D = New Point3D


        Dim Dis1 As Double
        Dim dis2 As Double
        Dim oPoint As Point3D
        Dim LI1 As Line
        Dim LI2 As Line
        Dim Ar As Arc
        Dim Ar1 As Arc

        Dim L1 As Line
        Dim L2 As Line
        Dim A1 As Arc
        Dim A2 As Arc
        ' Ents is filled from index 1, and slot 0 is never used, so the pair always sits in
        ' Ents(1) and Ents(2).
        Dim Ents() As Entity
        Dim Idx As Integer
        Dim Dis1a, Dis2a As Double
        Dim cP As Point3D = New Point3D
        Dim cPR As Double
        Dim cP2 As Point3D = New Point3D
        Dim cPR2 As Double

        ' These arrays receive intersection coordinates from the oGeometry routines, and the code
        ' reads them from index 1.
        Dim X() As Double
        Dim Y() As Double
        Dim xInt, yInt As Double

        ' With On Error Resume Next, a runtime error jumps to the next statement instead of ending
        ' the command. Later steps then run with whatever the variables already hold.
        On Error Resume Next
        If SelectedNumber() <> 2 Then Exit Sub

        lC1 = 0
        ReDim Ents(lC1)
        ' A third qualifying entity pushes lC1 to 3 and stops the scan. If one of the two selected
        ' entities sits on another layer, lC1 ends at 1. Either way the check below exits without
        ' changing anything.
        For lC As Integer = 0 To Entities.Count - 1
            Dim oEnt = Entities(lC)
            Dim s As String
            s = GetLayerName(oEnt)
            If oEnt.Selected And s = m_CurrentLayer Then
                If TypeOf oEnt Is Line Or TypeOf oEnt Is Arc Or TypeOf oEnt Is Circle Then
                    lC1 = lC1 + 1
                    If lC1 <= 2 Then
                        ReDim Preserve Ents(lC1)
                        Ents(lC1) = oEnt
                    Else
                        Exit For
                    End If
                End If
            End If

        Next lC
        If lC1 <> 2 Then
            Exit Sub
        End If
        If TypeOf Ents(1) Is Line And TypeOf Ents(2) Is Line Then
            L1 = Ents(1)
            P1 = GetWorkingPlanePoint(L1.StartPoint)
            P2 = GetWorkingPlanePoint(L1.EndPoint)
            L2 = Ents(2)
            p3 = GetWorkingPlanePoint(L2.StartPoint)
            p4 = GetWorkingPlanePoint(L2.EndPoint)
            ' If the lines do not meet, oPoint is Nothing and nothing is changed.
            oPoint = GetIntersectionPoint(P1, P2, p3, p4)
            If Not oPoint Is Nothing Then
                ' An intersection on an endpoint of both lines means the lines already meet there, so
                ' nothing is replaced and the originals stay.
                If (oPoint = P1 Or oPoint = P2) And (oPoint = p3 Or oPoint = p4) Then
                    Exit Sub
                End If
                ' In this branch the originals are deleted before any replacement line is built.
                DeleteSelectedEntities()
                ' extend P1-P2 to intersection of p3 p4
                Dis1 = Math.Sqrt((P1.X - oPoint.X) ^ 2 + (P1.Y - oPoint.Y) ^ 2)
                dis2 = Math.Sqrt((P2.X - oPoint.X) ^ 2 + (P2.Y - oPoint.Y) ^ 2)
                If dis2 <= Dis1 Then
                    LI1 = New Line(P1, oPoint)
                    LI1 = GetRealPlaneLine(LI1)
                    LI1.Selected = bSelect
                    AddAndRefresh(LI1, m_CurrentLayer, m_CurrentColor)
                Else
                    LI1 = New Line(P2, oPoint)
                    LI1 = GetRealPlaneLine(LI1)
                    LI1.Selected = bSelect
                    AddAndRefresh(LI1, m_CurrentLayer, m_CurrentColor)
                End If
                ' The second line follows the same rule but starts at the intersection. If p3 is
                ' nearer, the new line runs from oPoint to p4.
                Dis1 = Math.Sqrt((p4.X - oPoint.X) ^ 2 + (p4.Y - oPoint.Y) ^ 2)
                dis2 = Math.Sqrt((p3.X - oPoint.X) ^ 2 + (p3.Y - oPoint.Y) ^ 2)
                If dis2 <= Dis1 Then
                    LI1 = New Line(oPoint, p4)
                    LI1 = GetRealPlaneLine(LI1)
                    LI1.Selected = bSelect
                    AddAndRefresh(LI1, m_CurrentLayer, m_CurrentColor)
                Else
                    LI1 = New Line(oPoint, p3)
                    LI1 = GetRealPlaneLine(LI1)
                    LI1.Selected = bSelect
                    AddAndRefresh(LI1, m_CurrentLayer, m_CurrentColor)
                End If
                Invalidate()
            End If
        ElseIf (TypeOf Ents(1) Is Line And TypeOf Ents(2) Is Arc) Or (TypeOf Ents(1) Is Arc And TypeOf Ents(2) Is Line) Then
            ' Swapping puts the line in Ents(1), so both selection orders share one code path.
            If TypeOf Ents(1) Is Arc And TypeOf Ents(2) Is Line Then
                Swap(Ents(1), Ents(2))
            End If
            'extend P1 p2 to circle p3,p4 intersection with p1,p2 end closest to p3
            L1 = Ents(1)
            P1 = GetWorkingPlanePoint(L1.StartPoint)
            P2 = GetWorkingPlanePoint(L1.EndPoint)
            A2 = Ents(2)
            p3 = GetWorkingPlanePoint(A2.StartPoint)
            p4 = GetWorkingPlanePoint(A2.EndPoint)
            ' LastClick, the user's pick point, decides which intersection and which ends are
            ' kept. The intersection of the endpoint chords is used only when the pick cannot be
            ' mapped.
            oPoint = GetWorkingPlanePoint(LastClick)
            If oPoint Is Nothing Then
                oPoint = GetIntersectionPoint(P1, P2, p3, p4)
            End If
            If Not oPoint Is Nothing Then
                'cP2=Circle A2 Center
                cP2 = GetWorkingPlanePoint(A2.Center)
                cPR2 = A2.Radius
                Dim bIntersect As Boolean = False
                ' Passing the radius twice with rotation 0 treats the arc as a full circle. Idx is
                ' the number of hits, and 0 means the line misses the circle, so the entities stay
                ' unchanged.
                Idx = oGeometry.LineToEllipseIntersection(P1.X, P1.Y, P2.X, P2.Y, cP2.X, cP2.Y, cPR2, cPR2, 0.0,
                                                          bIntersect, X, Y)
                If Idx = 0 Then Exit Sub
                If Idx = 2 Then
                    'pick closest to oPoint
                    oMath.Distance(oPoint.X, oPoint.Y, X(1), Y(1), Dis1a)
                    oMath.Distance(oPoint.X, oPoint.Y, X(2), Y(2), Dis2a)
                    If Dis1a < Dis2a Then
                        xInt = X(1)
                        yInt = Y(1)
                    Else
                        xInt = X(2)
                        yInt = Y(2)
                    End If
                Else
                    xInt = X(1)
                    yInt = Y(1)
                End If
                ' extend the arc to the intersection point
                oMath.Distance(oPoint.X, oPoint.Y, p3.X, p3.Y, Dis1a)
                oMath.Distance(oPoint.X, oPoint.Y, p4.X, p4.Y, Dis2a)
                If Dis1a < Dis2a Then
                    Ar = New Arc(GetRealPlanePoint(cP2), GetRealPlanePoint(New Point3D(xInt, yInt, 0)), GetRealPlanePoint(p4))
                Else
                    Ar = New Arc(GetRealPlanePoint(cP2), GetRealPlanePoint(p3), GetRealPlanePoint(New Point3D(xInt, yInt, 0)))
                End If

                If Not Ar Is Nothing Then
                    ' Regen at 0.01 tolerance builds the arc's display geometry before it is
                    ' added.
                    Ar.Regen(0.01)
                    ' Deletion waits until the replacement arc exists, so the early exits above
                    ' leave the selection intact.
                    DeleteSelectedEntities()
                    ' The line end nearer the click moves to the intersection. A click near P1
                    ' yields a line from P2 to the intersection.
                    oMath.Distance(oPoint.X, oPoint.Y, P1.X, P1.Y, Dis1a)
                    oMath.Distance(oPoint.X, oPoint.Y, P2.X, P2.Y, Dis2a)
                    If Dis1a < Dis2a Then
                        LI1 = New Line(P2, New Point3D(xInt, yInt, 0))
                    Else
                        LI1 = New Line(P1, New Point3D(xInt, yInt, 0))
                    End If
                    LI1 = GetRealPlaneLine(LI1)
                    LI1.Selected = bSelect
                    AddAndRefresh(LI1, m_CurrentLayer, m_CurrentColor)
                    Ar.Selected = bSelect
                    AddAndRefresh(Ar, m_CurrentLayer, m_CurrentColor)
                    Invalidate()
                End If
            End If

        ElseIf TypeOf Ents(1) Is Arc And TypeOf Ents(2) Is Arc Then
            'extend both arcs to their intersection
            A1 = Ents(1)
            P1 = GetWorkingPlanePoint(A1.StartPoint)
            P2 = GetWorkingPlanePoint(A1.EndPoint)
            A2 = Ents(2)
            p3 = GetWorkingPlanePoint(A2.StartPoint)
            p4 = GetWorkingPlanePoint(A2.EndPoint)
            oPoint = GetWorkingPlanePoint(LastClick)
            If oPoint Is Nothing Then
                oPoint = GetIntersectionPoint(P1, P2, p3, p4)
            End If
            If Not oPoint Is Nothing Then
                'cP=Circle A1 Center, cP2=Circle A2 Center
                cP = GetWorkingPlanePoint(A1.Center)
                cP2 = GetWorkingPlanePoint(A2.Center)
                cPR = A1.Radius
                cPR2 = A2.Radius
                ' Both arcs are treated as full circles. Idx counts their common points, and 0
                ' means the circles are apart or nested, which ends the command unchanged.
                Idx = oGeometry.EllipseToEllipseIntersection(cP.X, cP.Y, cPR, cPR,
                                                             0, cP2.X, cP2.Y, cPR2, cPR2, 0.0, X, Y)
                If Idx = 0 Then Exit Sub
                If Idx = 2 Then
                    'pick closest to oPoint
                    oMath.Distance(oPoint.X, oPoint.Y, X(1), Y(1), Dis1a)
                    oMath.Distance(oPoint.X, oPoint.Y, X(2), Y(2), Dis2a)
                    If Dis1a < Dis2a Then
                        xInt = X(1)
                        yInt = Y(1)
                    Else
                        xInt = X(2)
                        yInt = Y(2)
                    End If
                Else
                    xInt = X(1)
                    yInt = Y(1)
                End If
                ' extend arc2
                oMath.Distance(oPoint.X, oPoint.Y, p3.X, p3.Y, Dis1a)
                oMath.Distance(oPoint.X, oPoint.Y, p4.X, p4.Y, Dis2a)
                ' Arc2's endpoint nearer the click moves to the chosen intersection, using the
                ' same rule as the line-arc case.
                If Dis1a < Dis2a Then
                    Ar = New Arc(GetRealPlanePoint(cP2), GetRealPlanePoint(New Point3D(xInt, yInt, 0)),
                                 GetRealPlanePoint(p4))
                Else
                    Ar = New Arc(GetRealPlanePoint(cP2), GetRealPlanePoint(p3),
                                 GetRealPlanePoint(New Point3D(xInt, yInt, 0)))
                End If

                If Not Ar Is Nothing Then
                    Ar.Regen(0.01)
                    ' Arc1 follows the same rule with P1 and P2. A click nearer P1 gives an arc
                    ' from the intersection to P2.
                    oMath.Distance(oPoint.X, oPoint.Y, P1.X, P1.Y, Dis1a)
                    oMath.Distance(oPoint.X, oPoint.Y, P2.X, P2.Y, Dis2a)
                    If Dis1a < Dis2a Then
                        Ar1 = New Arc(GetRealPlanePoint(cP), GetRealPlanePoint(New Point3D(xInt, yInt, 0)),
                                      GetRealPlanePoint(P2))
                    Else
                        Ar1 = New Arc(GetRealPlanePoint(cP), GetRealPlanePoint(P1),
                                      GetRealPlanePoint(New Point3D(xInt, yInt, 0)))
                    End If
                    If Not Ar1 Is Nothing Then
                        Ar1.Regen(0.01)
                        ' Both replacement arcs are built before the originals are removed.
                        DeleteSelectedEntities()
                        Ar1.Selected = bSelect
                        AddAndRefresh(Ar1, m_CurrentLayer, m_CurrentColor)
                        Ar.Selected = bSelect
                        AddAndRefresh(Ar, m_CurrentLayer, m_CurrentColor)
                        Invalidate()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Routes by selection count. Two entities go to the two-entity routine whatever the radius.
    ''' More than two go to the many-entity routine only when the radius is nonzero. Zero or one
    ''' selected entity does nothing.
    ''' </summary>
    Public Sub DoArcFillet(ByVal ArcFilletRadius As Double)
        ' tries to fillet the number of entities selected

        Dim iCount As Integer

        iCount = SelectedNumber()
        ' This handler is set after SelectedNumber runs, so it covers only the fillet calls.
        On Error Resume Next

        If iCount = 2 Then
            DoArcFilletTwoEntities(ArcFilletRadius)
        ElseIf iCount > 2 Then
            If ArcFilletRadius <> 0.0 Then
                DoFilletArcManyEntities(ArcFilletRadius)
            End If
        End If
    End Sub

End Class
End Namespace
