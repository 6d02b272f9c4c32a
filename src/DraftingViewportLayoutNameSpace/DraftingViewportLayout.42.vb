' Steps the user through a wrapping sequence of on-screen text boxes for drafting commands. Each
' value is stored in TextBoxValues under a 1-based index running from 1 to TextBoxMaxIndex.
' NextTextBox and PreviousTextBox save the visible text before moving, then redraw through
' ShowTextBoxes. Reaching the last index, or any advance in some object manipulator modes, hides
' the input and calls ExecuteTextBoxCommand. Four of the routines report errors through
' ShowErrorMessage and then resume at the next statement.
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot.ObjectManipulator
Imports devDept.Eyeshot.Translators
Imports devDept.Geometry
Imports devDept.Graphics

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout

    Public Sub NextTextBox()
        On Error GoTo errHandler
        If TextBoxValues Is Nothing Then Exit Sub
        ' The slot at TextBoxMaxIndex is never filled from TextBox1, in either direction.
        If TextBoxCurrentIndex <> TextBoxMaxIndex Then
            TextBoxValues(TextBoxCurrentIndex) = TextBox1.Text
        End If
        ' For polar arrays the first entry is the item count, and the angle is fixed at a full
        ' circle. Val turns "6" into 6 and non-numeric text into 0.
        If CommandPolarArray And TextBoxCurrentIndex = 1 Then
            ArrayCnt = Val(TextBoxValues(TextBoxCurrentIndex))
            ArrayAngle = 360
        End If
        TextBoxCurrentIndex = TextBoxCurrentIndex + 1
        ' Wraps forward, e.g. with TextBoxMaxIndex 3, index 3 becomes 4 and then 1.
        If TextBoxCurrentIndex > TextBoxMaxIndex Then TextBoxCurrentIndex = 1
        ShowTextBoxes(mouseLocation, current)
        If ObjectManipulatorLine And CommandObjectManipulator Then
            ' Action type 0 executes only on reaching the last index, like the general case. Type
            ' 1 and arc mode execute on every advance.
            If ObjectManipulatoractionType = 0 Then
                If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                    ' Selecting all the text lets the next typed value replace the one shown.
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                Else
                    Dim Complete As Boolean = True
                    TextBox1.Visible = False
                    Button1.Visible = False
                    Me.ExecuteTextBoxCommand()
                End If
            ElseIf ObjectManipulatoractionType = 1 Then
                TextBox1.Visible = False
                Button1.Visible = False
                Me.ExecuteTextBoxCommand()
            End If
        ElseIf ObjectManipulatorArc Then
            TextBox1.Visible = False
            Button1.Visible = False
            Me.ExecuteTextBoxCommand()
        Else
            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.SelectionStart = 0
                TextBox1.SelectionLength = Len(TextBox1.Text)
            Else
                Dim Complete As Boolean = True
                TextBox1.Visible = False
                Button1.Visible = False
                Me.ExecuteTextBoxCommand()
            End If
        End If

        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub NextTextBox", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    Public Sub Escape_Pressed()
        If Not Me.CommandIsActive Then
            Me.Entities.ClearSelection()
            Me.Invalidate()
        End If
    End Sub

    Public Sub Enter_Pressed()
        If Me.CommandObjectManipulator Then
            ' Enter applies the manipulator only while no text box input is showing.
            If Not TextBox1.Visible Then Me.ApplyObjectManipulator()
        End If
    End Sub

    Public Sub CancelTextBoxes()
        On Error GoTo errHandler
        ' Count is read as a Boolean, so with zero points nothing is reset.
        If points.Count Then
            Me.ClearPoints()
            Me.Invalidate()
            ' Ending and then starting again restarts the text box sequence from scratch once the
            ' points are cleared.
            Me.EndTextBoxes()
            Me.StartTextBoxes()
        End If
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub CancelTextBoxes", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    Public Sub PreviousTextBox()
        On Error GoTo errHandler
        If TextBoxCurrentIndex <> TextBoxMaxIndex Then TextBoxValues(TextBoxCurrentIndex) = TextBox1.Text
        TextBoxCurrentIndex = TextBoxCurrentIndex - 1
        ' Wraps backward, so index 1 moves to TextBoxMaxIndex.
        If TextBoxCurrentIndex < 1 Then TextBoxCurrentIndex = TextBoxMaxIndex
        ShowTextBoxes(mouseLocation, current)
        If TextBoxCurrentIndex <> TextBoxMaxIndex Then
            TextBox1.SelectionStart = 0
            TextBox1.SelectionLength = Len(TextBox1.Text)
        End If

        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub PreviousTextBox", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    Public Sub DeleteSelectedEntities()
        On Error GoTo errHandler
        Me.Entities.DeleteSelected()

        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub DeleteSelectedEntities", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    Private Function TextLength(ByVal sText As String) As Integer
        ' Measures the pixel width in m_TextFont and adds 20 of padding, e.g. 84.3 becomes
        ' CInt(104.3) = 104.
        Dim g As System.Drawing.Graphics = Me.CreateGraphics()
        Dim textSize As New SizeF()
        textSize = g.MeasureString(sText, Me.m_TextFont)
        g.Dispose()
        Return CInt(textSize.Width + 20.0F)
    End Function

End Class
End Namespace
