Imports System.Runtime.CompilerServices

''' <summary>
''' The few Win32 calls the program makes through LibApi, written in managed code so they also run
''' where the Windows DLLs cannot be loaded. A region handle is a key into a table of polygons kept
''' here; 0 is returned for a failed CreatePolygonRgn, as the Win32 call does.
''' </summary>
Module LibApi

    Private Const ALTERNATE As Integer = 1
    Private Const WINDING As Integer = 2

    ''' <summary>
    ''' A polygon region: its vertices and the fill mode it was created with.
    ''' </summary>
    Private Structure PolygonRegion
        Dim Points() As POINTAPI
        Dim FillMode As Integer
    End Structure

    Private m_oRegions As New Dictionary(Of Integer, PolygonRegion)
    Private m_lLastRegion As Integer

    Public Sub Sleep(ByVal dwMilliseconds As Integer)
        System.Threading.Thread.Sleep(dwMilliseconds)
    End Sub

    Public Sub Beep()
        Interaction.Beep()
    End Sub

    ''' <summary>
    ''' lpPoint is the first of nCount points that follow one another in an array, passed ByRef as
    ''' the Win32 call takes it; the other points are read from the elements after it.
    ''' </summary>
    Public Function CreatePolygonRgn(ByRef lpPoint As POINTAPI, ByVal nCount As Integer, ByVal nPolyFillMode As Integer) As Integer
        Dim tRegion As New PolygonRegion
        Dim i As Integer

        If nCount < 3 Then Return 0
        If nPolyFillMode <> ALTERNATE And nPolyFillMode <> WINDING Then Return 0

        ReDim tRegion.Points(nCount - 1)
        For i = 0 To nCount - 1
            tRegion.Points(i) = System.Runtime.CompilerServices.Unsafe.Add(lpPoint, i)
        Next i
        tRegion.FillMode = nPolyFillMode

        SyncLock m_oRegions
            m_lLastRegion += 1
            m_oRegions.Add(m_lLastRegion, tRegion)
            CreatePolygonRgn = m_lLastRegion
        End SyncLock

    End Function

    ''' <summary>
    ''' Non-zero when (X, Y) is inside the region. ALTERNATE counts the edge crossings of a ray
    ''' (odd is inside); WINDING sums the signed crossings (non-zero is inside).
    ''' </summary>
    Public Function PtInRegion(ByVal hRgn As Integer, ByVal X As Integer, ByVal Y As Integer) As Integer
        Dim tRegion As PolygonRegion
        Dim i As Integer, j As Integer
        Dim lCrossings As Integer
        Dim lWinding As Integer
        Dim xCross As Double

        SyncLock m_oRegions
            If Not m_oRegions.TryGetValue(hRgn, tRegion) Then Return 0
        End SyncLock

        j = UBound(tRegion.Points)
        For i = 0 To UBound(tRegion.Points)
            ' Edge from point j to point i. The half-open test on Y counts a vertex on the ray once.
            If (tRegion.Points(i).Y > Y) <> (tRegion.Points(j).Y > Y) Then
                xCross = tRegion.Points(i).X + CDbl(Y - tRegion.Points(i).Y) * (tRegion.Points(j).X - tRegion.Points(i).X) / (tRegion.Points(j).Y - tRegion.Points(i).Y)
                If X < xCross Then
                    lCrossings += 1
                    If tRegion.Points(j).Y > tRegion.Points(i).Y Then
                        lWinding += 1
                    Else
                        lWinding -= 1
                    End If
                End If
            End If
            j = i
        Next i

        If tRegion.FillMode = WINDING Then
            If lWinding <> 0 Then Return 1
        Else
            If (lCrossings Mod 2) = 1 Then Return 1
        End If
        Return 0

    End Function

    ''' <summary>
    ''' Frees a region handle. Returns 0 for a handle that is not in the table.
    ''' </summary>
    Public Function DeleteObject(ByVal hObject As Integer) As Integer
        SyncLock m_oRegions
            If m_oRegions.Remove(hObject) Then Return 1
        End SyncLock
        Return 0
    End Function

End Module
