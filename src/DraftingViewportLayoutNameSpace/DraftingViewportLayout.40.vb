' Drives step-by-step value entry in the viewport: a text box collects one value per index, and a
' button replaces it once the index reaches the maximum. ValidateTextBoxValues reads the current
' entry, cleans or evaluates it, stores it into revolve settings by index, then calls NextTextBox.
' PauseTextBoxes hides the controls and sets bPauseTextBoxes, which ResumeTextBoxes requires
' before restoring them. EndTextBoxes resets the index state. Errors are reported and then skipped
' with Resume Next.
Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits devDept.Eyeshot.ViewportLayout

    'TEXT
    Public Sub EndTextBoxes()
        On Error GoTo Error_Handler

        ' Returns before touching any state if either control is missing, so the indices keep
        ' their values.
        If TextBox1 Is Nothing Then Exit Sub
        If Button1 Is Nothing Then Exit Sub

        TextBox1.Visible = False
        Button1.Visible = False

        TextBoxMaxIndex = 0
        TextBoxCurrentIndex = 0
        TextBoxValues = Nothing
        TextBox1.Text = ""

        Call HideMouse()

        Exit Sub

Error_Handler:
        Call ShowErrorMessage(Err.Description, "Sub EndTextBoxes", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    'TEXT
    Public Sub PauseTextBoxes()
        On Error GoTo Error_Handler

        TextBox1.Visible = False
        Button1.Visible = False
        Invalidate()

        bPauseTextBoxes = True

        Exit Sub

Error_Handler:
        Call ShowErrorMessage(Err.Description, "Sub PauseTextBoxes", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    'TEXT
    Public Function ResumeTextBoxes() As Boolean
        On Error GoTo Error_Handler

        ' Resumes only after a pause and with a nonzero maximum index; otherwise returns False.
        If TextBoxMaxIndex <> 0 And bPauseTextBoxes Then
            If TextBoxCurrentIndex < TextBoxMaxIndex Then
                TextBox1.Visible = True
                Button1.Visible = False
            Else
                TextBox1.Visible = False
                Button1.Visible = True
                ' Leaves with the default False and bPauseTextBoxes still set, showing only the
                ' button once every entry is used.
                Exit Function
            End If

            bPauseTextBoxes = False

            Return True
        Else
            Return False
        End If

        Exit Function

Error_Handler:
        Call ShowErrorMessage(Err.Description, "Function ResumeTextBoxes", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    'TEXT
    Public Sub ValidateTextBoxValues()
        On Error GoTo Error_Handler

        Dim VarL1 As String = ""        'Returned value
        Dim VarL2 As String = ""        'Returned value
        Dim VarL3 As String = ""        'Returned value
        Dim VarL4 As Boolean = False    'Returned value

        Dim bCalc As Boolean

        '****************************************************
        'Check for distance value
        VarL1 = Trim(TextBox1.Text)

        If Dialog_SetData Then
            'INS/DEL - DIALOG
            Call Replacement(VarL1, " ", "")
            Call Replacement(VarL1, ",", ".")
            ' In dialog mode the stored value is the right-trimmed raw text rather than the
            ' cleaned VarL1.
            VarL2 = RTrim(TextBox1.Text) 'TextBoxCurrentIndex points to the previous data but we read the data of the current Column
        Else
            If TextBoxCurrentIndex = 1 And CommandText And points.Count = 1 Then
                'Draft-Text - No calc
                VarL2 = RTrim(TextBox1.Text)
            Else
                'Find and remove ALL spaces
                Call Replacement(VarL1, " ", "")

                'Find, replace ALL commas
                Call Replacement(VarL1, ",", ".")

                ' With spaces removed and commas replaced, an entry of "1 ,5" reaches
                ' TextCalculator as "1.5". A False result exits before NextTextBox, so the index
                ' does not advance.
                bCalc = TextCalculator(VarL1, VarL2, VarL4, VarL3)
                If Not bCalc Then Exit Sub
            End If
        End If

        TextBox1.Text = VarL2

        'Revolve solid
        If CommandRevolveSolid Then
            If TextBoxCurrentIndex = 1 Then
                ' Index 1 holds the slice count, 2 the start angle and 3 the increment. CInt
                ' rounds a fractional count.
                RevolveSlices = CInt(ValReplaceComma(VarL2))
            ElseIf TextBoxCurrentIndex = 2 Then
                RevolveStartAngle = ValReplaceComma(VarL2)
            ElseIf TextBoxCurrentIndex = 3 Then
                RevolveIncrement = ValReplaceComma(VarL2)
            Else
                'Do nothing
            End If
            OldRevolveSlices = 0
        ElseIf CommandRevolveSurface Then
            If TextBoxCurrentIndex = 1 Then
                RevolveStartAngle = ValReplaceComma(VarL2)
            Else
                'Do nothing
            End If
        Else
            'Do nothing
        End If

        ' Also reached after a handled error, because Resume Next continues with the following
        ' statement.
        Call NextTextBox()

        Exit Sub

Error_Handler:
        Call ShowErrorMessage(Err.Description, "Sub ValidateTextBoxValues", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

End Class
End Namespace
