' Works out the on-screen extent of a selection and imports DXF files into Geometry records.
' GetSelectionExtents works on a copy of one geometry entry. It tags the selected entities with
' layer ID -99, breaks them down with ExplodeInsert, ExplodeSelection and ExplodeLine, then takes
' the minimum and maximum of the tagged points. ImportDXF reads a DXF file in one forward pass:
' the version, the layer table, each block into DXFGeo(1..), then the ENTITIES section into
' DXFGeo(0). ParseDXF turns one section's lines into key/value datasets and passes each to
' PrepareDXFEntity.
Option Strict Off
Option Explicit On

Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Graphics
Imports VB = Microsoft.VisualBasic


Partial Friend Class cGeometry

    Private u() As Double

#Region "Funktionen zur Selektion am Bildschirm"
   
    ''' <summary>
    ''' Returns P1 as the smallest X/Y and P2 as the largest X/Y of the tagged points. If nothing is
    ''' selected, it returns a default CadLine. If no tagged point remains, P1 stays at 32000 and P2
    ''' at -32000, so P1 ends up greater than P2.
    ''' </summary>
    Private Function GetSelectionExtents(ByRef eSel() As SelSet, ByRef MyGeo() As Geometry, ByRef GNum As Short) As CadLine
        GetSelectionExtents = New CadLine
        If Not isSelected(eSel) Then Exit Function
        On Error GoTo err_

        Dim ii As Short
        Dim n As Short
        Dim TmpGeo() As Geometry
        Dim eSSet() As SelSet = Nothing

        ' The outer array is copied entry by entry. Entry GNum then gets new cloned arrays, so the
        ' steps below work on array instances other than those held by MyGeo(GNum).
        ReDim TmpGeo(UBound(MyGeo))

        For ii = 0 To UBound(MyGeo)
            TmpGeo(ii) = MyGeo(ii)
        Next ii
        TmpGeo(GNum).Points = CopyGeoArray(MyGeo(GNum).Points)
        TmpGeo(GNum).Lines = CopyGeoArray(MyGeo(GNum).Lines)
        TmpGeo(GNum).Arcs = CopyGeoArray(MyGeo(GNum).Arcs)
        TmpGeo(GNum).Ellipses = CopyGeoArray(MyGeo(GNum).Ellipses)
        TmpGeo(GNum).Splines = CopyGeoArray(MyGeo(GNum).Splines)
        TmpGeo(GNum).PolyLines = CopyGeoArray(MyGeo(GNum).PolyLines)
        TmpGeo(GNum).Inserts = CopyGeoArray(MyGeo(GNum).Inserts)

        For ii = 0 To UBound(eSel)
            With eSel(ii)

                Select Case .Type

                    Case "Point"
                        ' -99 marks an entity as selected, and the final scan reads only points
                        ' carrying this value. Type strings must match exactly, and any other type
                        ' is ignored.
                        TmpGeo(GNum).Points(.Index).Layer.ID = -99
                    Case "Line"
                        TmpGeo(GNum).Lines(.Index).Layer.ID = -99
                    Case "Arc"
                        TmpGeo(GNum).Arcs(.Index).Layer.ID = -99
                    Case "Ellipse"
                        TmpGeo(GNum).Ellipses(.Index).Layer.ID = -99
                    Case "Spline"
                        TmpGeo(GNum).Splines(.Index).Layer.ID = -99
                    Case "PolyLine"
                        TmpGeo(GNum).PolyLines(.Index).Layer.ID = -99
                    Case "Insert"
                        TmpGeo(GNum).Inserts(.Index).Layer.ID = -99
                End Select
            End With
        Next ii

        ' Each of these loops takes its upper bound once and walks the indices downward to 0.
        n = UBound(TmpGeo(GNum).Inserts)
        For ii = n To 0 Step -1
            Call ExplodeInsert(TmpGeo, GNum, ii)
        Next ii
        Call SelectAllGeo(eSSet, TmpGeo(GNum))

        For ii = UBound(eSSet) To 0 Step -1
            Call ExplodeSelection(TmpGeo(GNum), eSSet(ii))
        Next ii

        For ii = UBound(TmpGeo(GNum).Lines) To 0 Step -1
            Call ExplodeLine(TmpGeo(GNum), ii)
        Next ii

        ' Start values for the min/max scan. For example, tagged points (1,5) and (4,2) give
        ' P1=(1,2) and P2=(4,5).
        GetSelectionExtents.P1.X = 32000
        GetSelectionExtents.P1.Y = 32000
        GetSelectionExtents.P2.X = -32000
        GetSelectionExtents.P2.Y = -32000

        For ii = 0 To UBound(TmpGeo(GNum).Points)
            If TmpGeo(GNum).Points(ii).Layer.ID = -99 Then
                If TmpGeo(GNum).Points(ii).X < GetSelectionExtents.P1.X Then GetSelectionExtents.P1.X = TmpGeo(GNum).Points(ii).X
                If TmpGeo(GNum).Points(ii).Y < GetSelectionExtents.P1.Y Then GetSelectionExtents.P1.Y = TmpGeo(GNum).Points(ii).Y
                If TmpGeo(GNum).Points(ii).X > GetSelectionExtents.P2.X Then GetSelectionExtents.P2.X = TmpGeo(GNum).Points(ii).X
                If TmpGeo(GNum).Points(ii).Y > GetSelectionExtents.P2.Y Then GetSelectionExtents.P2.Y = TmpGeo(GNum).Points(ii).Y
            End If
        Next ii
        Exit Function
' On any error, execution resumes at the statement after the failing one, so the function still
' returns whatever extents it had reached.
err_:
        n = -1
        Resume Next

    End Function

    ''' <summary>
    ''' Returns Nothing for a Nothing array. Otherwise it returns a shallow clone, which is a new
    ''' array holding the same elements.
    ''' </summary>
    Private Function CopyGeoArray(Of T)(ByVal a() As T) As T()
        If a Is Nothing Then Return Nothing
        Return CType(a.Clone(), T())
    End Function

#End Region

#Region "Funktionen zum Laden und Importieren von Daten"

    ''' <summary>
    ''' The file is read strictly forward, so the calls must follow the section order of the file:
    ''' header version, TABLES/LAYER, BLOCKS, ENTITIES. DXFGeo is reset to one slot, and slot 0
    ''' receives the main entities.
    ''' </summary>
    Private Sub ImportDXF(ByRef Status As Object, ByRef DXFGeo() As Geometry, ByRef DXFLayers() As CADLayer, ByRef FileDXF As String)
        On Error GoTo err_
        Dim handle As Short
        Dim s() As String = Nothing
        Dim vers As String
        Dim IsFin As Boolean

        ReDim DXFGeo(0)
        handle = FreeFile()
        FileOpen(handle, FileDXF, OpenMode.Input)
        'Version auslesen
        Call FindCommand(handle, "$ACADVER")
        ' In the header, the group code 1 comes right after $ACADVER, and the following line holds
        ' the version string.
        Call FindCommand(handle, "1")

        vers = LineInput(handle)

        ''*******Layers auslesen ***********
        Call FindCommand(handle, "TABLES")
        ' The layer lines collected in s become DXFLayers, which block and entity parsing both use
        ' later.
        Call GetSection(handle, "LAYER", "ENDSEC", "ENDSEC", s)

        Call ParseDXFLayers(s, DXFLayers)

        ''Stangen auslesen
        Call FindCommand(handle, "BLOCKS")
        Dim start As Boolean
        Dim ii As Short
        start = True
        ii = 1
        Do While Not IsFin

            If GetSection(handle, "BLOCK", "ENDBLK", "ENDSEC", s) Then
                ' The slot at index ii is allocated before parsing. ii advances only when ParseDXF
                ' returns True; otherwise the next block reuses that slot.
                ReDim Preserve DXFGeo(ii)

                If ParseDXF(s, DXFGeo(UBound(DXFGeo)), DXFLayers, vers, True) Then
                    ii = ii + 1

                End If

                ' Status is late-bound, so it must expose a Caption property.
                Status.Caption = "Importing Block" & DXFGeo(UBound(DXFGeo)).Name

            Else
                IsFin = True
            End If

        Loop

        IsFin = False

        ''*********Jetzt das Hauptprogramm auslesen*************
        Call GetSection(handle, "ENTITIES", "ENDSEC", "ENDSEC", s)

        ' All entity lines are already held in s, so the file can be closed before parsing them.
        FileClose(handle)

        Status.Caption = "Importing PV"

        Call ParseDXF(s, DXFGeo(0), DXFLayers, vers, False)

        Exit Sub
err_:
        Call ShowErrorMessage(Err.Description, "Sub ImportDXF", "cGeometry.vb")
        Resume Next

    End Sub

    Private Function MoveInsert(ByRef MyInsert As CadInsert, ByRef dX As Double, ByRef dY As Double) As CadInsert
        On Error GoTo err_
        Dim TempInsert As CadInsert

        TempInsert = MyInsert
        TempInsert.Base.X = MyInsert.Base.X + dX
        TempInsert.Base.Y = MyInsert.Base.Y + dY

        MoveInsert = TempInsert

        Exit Function
err_:
        Call ShowErrorMessage(Err.Description, "Function MoveInsert", "cGeometry.vb")

        Resume Next
    End Function

    ''' <summary>
    ''' For a block, parsing starts at the line after the first "2" group code, which gives the
    ''' block name. For the main section, start stays 0. Each line that IsDXFCommand accepts opens a
    ''' new dataset of key/value pairs.
    ''' </summary>
    Private Function ParseDXF(ByRef sArray() As String, ByRef bGeo As Geometry, ByRef MyLayers() As CADLayer, ByRef Version As String, ByRef isBlock As Boolean) As Boolean
        On Error GoTo Err_


        Dim start As Integer
        Dim ii As Integer
        Dim MyDataSet() As DataSet
        Dim nSet As Integer
        Dim nKey As Integer

        If isBlock Then
            start = SearchSection(sArray, start, "2") + 1

        End If



        bGeo.Name = sArray(start)
        If Not isBlock Then
            ' Lets the UI process pending messages during the long main-section parse.
            Application.DoEvents()
        End If

        For ii = start To UBound(sArray)
            If IsDXFCommand(sArray(ii)) Then
                ReDim Preserve MyDataSet(nSet)
                MyDataSet(nSet).Type = sArray(ii)

                Select Case MyDataSet(nSet).Type
                    ' INSERT and DIMENSION jump to their "2" group code instead of the position
                    ' returned by FindStart.
                    Case "INSERT", "DIMENSION"
                        ii = SearchSection(sArray, ii, "2")
                    Case Else
                        ii = FindStart(sArray, ii, Version)

                End Select


                ' POLYLINE keeps reading pairs across the "0" lines of its vertex records until
                ' SEQEND or ENDSEC, so all vertices land in one dataset. Every other entity stops
                ' at its next "0" code.
                If MyDataSet(nSet).Type = "POLYLINE" Then
                    'Special Treatment fpr Polylines
                    While (ii + 1) <= UBound(sArray) AndAlso UCase(sArray(ii)) <> "ENDSEC" AndAlso UCase(sArray(ii)) _
                       <> "SEQEND" AndAlso UCase(sArray(ii + 1)) <> "ENDSEC" AndAlso _
                       UCase(sArray(ii + 1)) <> "SEQEND"
                        ReDim Preserve MyDataSet(nSet).Data(nKey)
                        MyDataSet(nSet).Data(nKey).Key = sArray(ii)
                        MyDataSet(nSet).Data(nKey).Value = (sArray(ii + 1))
                        nKey = nKey + 1
                        ii = ii + 2

                    End While

                Else

                    While (ii + 1) <= UBound(sArray) AndAlso UCase(sArray(ii)) <> "0"
                        ReDim Preserve MyDataSet(nSet).Data(nKey)
                        MyDataSet(nSet).Data(nKey).Key = sArray(ii)
                        MyDataSet(nSet).Data(nKey).Value = (sArray(ii + 1))
                        nKey = nKey + 1
                        ' The pair loop stops with ii on a "0" line. The For loop's Next then
                        ' moves ii to the following line, the next entity's type name.
                        ii = ii + 2

                    End While

                End If



                ' nKey is reset after this call, so each dataset's Data array starts at index 0.
                Call PrepareDXFEntity(MyDataSet(nSet), bGeo, MyLayers)

                nSet = nSet + 1
                nKey = 0

            End If
        Next

        ParseDXF = True
        Exit Function

Err_:
        ' Resume Next continues with the next statement, so parsing goes on after an error is
        ' reported.
        Call ShowErrorMessage(Err.Description, "Function ParseDXF", "cGeometry.vb")
        Resume Next

    End Function

#End Region

End Class
