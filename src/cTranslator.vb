''' <summary>
''' Loads a language table of id=text lines into a keyed Collection and answers lookups by id.
''' Initialize picks the file from the language code and loads it only if it exists; GetText then
''' reads the Collection, where a blank id returns "" while a missing id or an unloaded table ends
''' in the silent handler and returns Nothing.
''' </summary>
Friend Class cTranslator

    Private m_oCol As Collection

    Sub Initialize(ByRef sLang As String)
        ' opens the table corresponding to <sLang>
        Dim sFile As String

        ' sLang is ByRef, so a blank code is replaced by "ENG" in the caller's variable too.
        If sLang = "" Then sLang = "ENG"

        sFile = sOptionsDirectory & "Dictionaries\" & sLang & ".ini"
        If IsFile(sFile) Then
            Call pReadTranFile(sFile)
        End If

    End Sub

    Public Function GetText(ByRef sId As String) As String

        On Error GoTo eh
        If sId <> "" Then
            GetText = RTrim(m_oCol.Item(sId))
        Else
            GetText = ""
        End If
        Exit Function
eh:

    End Function

    Private Sub pReadTranFile(ByRef sFile As String)

        Dim S As String, v() As String, sT() As String
        Dim s_ID As String, n As Integer, i As Integer, sRep As String
        Dim bytes() As Byte
        Dim sHtml As String
        On Error GoTo eh

        m_oCol = New Collection

        bytes = System.IO.File.ReadAllBytes(sFile)
        sHtml = System.Text.Encoding.UTF8.GetString(bytes)
        ' The UTF-8 byte order mark is dropped so it does not become part of the first id.
        If sHtml.Length > 0 AndAlso sHtml(0) = ChrW(&HFEFF) Then sHtml = sHtml.Substring(1)

        n = GetToken(sHtml, v, Chr(13) & Chr(10))

        For i = 1 To n

            S = RTrim(v(i))

            If InStr(S, "=") > 0 Then
                ' Text after a second "=" on the line stays part of the value.
                sT = Split(S, "=", 2)
                s_ID = Trim(sT(0))

                sRep = Trim(sT(1))

                Call Replacement(sRep, "[\p]", Chr(13) & Chr(10))

                ' The first line with a given id wins and later duplicates are ignored; Collection
                ' keys match without regard to case.
                If Not pExists(s_ID) Then
                    m_oCol.Add(sRep, s_ID)
                End If
            End If

        Next i

        Exit Sub
' A failing statement is skipped and reading goes on, so one bad line does not stop the load.
eh:
        Resume Next
    End Sub

    Private Function pExists(ByRef sId As String) As Boolean

        Dim s As String
        On Error GoTo eh
        s = m_oCol.Item(sId)
        pExists = True
eh:
        If pExists Then
        End If
    End Function

    Private Sub Class_Terminate_Renamed()
        m_oCol = Nothing
    End Sub

End Class
