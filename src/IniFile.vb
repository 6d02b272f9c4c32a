''' <summary>
''' The program's settings file: plain ini text ([Section] lines and Key=Value lines) that cIni
''' and a person can read too. Sections and keys keep the order they were added in and are found
''' without regard to case.
''' </summary>
Friend Class IniFile

    Private m_oSections As New List(Of IniSection)

    ''' <summary>
    ''' Reads the file. With bMerge False the sections read so far are dropped first; with True the
    ''' file's keys are laid over them.
    ''' </summary>
    Public Sub Load(ByVal sFileName As String, Optional ByVal bMerge As Boolean = False)
        Dim oSection As IniSection = Nothing
        Dim sLine As String
        Dim n As Integer

        If Not bMerge Then m_oSections.Clear()
        If Not IO.File.Exists(sFileName) Then Exit Sub

        For Each sLine In IO.File.ReadAllLines(sFileName)
            sLine = Trim(sLine)
            If sLine = "" OrElse sLine.StartsWith(";") Then Continue For
            If sLine.StartsWith("[") AndAlso sLine.EndsWith("]") Then
                oSection = AddSection(sLine.Substring(1, sLine.Length - 2).Trim)
            ElseIf oSection IsNot Nothing Then
                n = sLine.IndexOf("="c)
                If n < 0 Then
                    oSection.AddKey(sLine).Value = ""
                Else
                    oSection.AddKey(sLine.Substring(0, n).Trim).Value = sLine.Substring(n + 1).Trim
                End If
            End If
        Next
    End Sub

    Public Sub Save(ByVal sFileName As String)
        Dim oText As New System.Text.StringBuilder

        For Each oSection As IniSection In m_oSections
            oText.AppendLine("[" & oSection.Name & "]")
            For Each oKey As IniKey In oSection.Keys
                oText.AppendLine(oKey.Name & "=" & oKey.Value)
            Next
            oText.AppendLine()
        Next
        IO.File.WriteAllText(sFileName, oText.ToString)
    End Sub

    ''' <summary>
    ''' Returns the section of that name, adding it when there is none.
    ''' </summary>
    Public Function AddSection(ByVal sSection As String) As IniSection
        Dim oSection As IniSection = GetSection(sSection)

        If oSection Is Nothing Then
            oSection = New IniSection(sSection)
            m_oSections.Add(oSection)
        End If
        Return oSection
    End Function

    Public Function GetSection(ByVal sSection As String) As IniSection
        For Each oSection As IniSection In m_oSections
            If String.Equals(oSection.Name, sSection, StringComparison.OrdinalIgnoreCase) Then Return oSection
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The key's value, or "" when the section or the key is missing.
    ''' </summary>
    Public Function GetKeyValue(ByVal sSection As String, ByVal sKey As String) As String
        Dim oSection As IniSection = GetSection(sSection)
        Dim oKey As IniKey

        If oSection Is Nothing Then Return ""
        oKey = oSection.GetKey(sKey)
        If oKey Is Nothing Then Return ""
        Return oKey.Value
    End Function

    Public Sub SetKeyValue(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        AddSection(sSection).AddKey(sKey).Value = sValue
    End Sub

    Friend Class IniSection

        Public ReadOnly Name As String
        Public ReadOnly Keys As New List(Of IniKey)

        Public Sub New(ByVal sName As String)
            Name = sName
        End Sub

        ''' <summary>
        ''' Returns the key of that name, adding it with an empty value when there is none.
        ''' </summary>
        Public Function AddKey(ByVal sKey As String) As IniKey
            Dim oKey As IniKey = GetKey(sKey)

            If oKey Is Nothing Then
                oKey = New IniKey(sKey)
                Keys.Add(oKey)
            End If
            Return oKey
        End Function

        Public Function GetKey(ByVal sKey As String) As IniKey
            For Each oKey As IniKey In Keys
                If String.Equals(oKey.Name, sKey, StringComparison.OrdinalIgnoreCase) Then Return oKey
            Next
            Return Nothing
        End Function

    End Class

    Friend Class IniKey

        Public ReadOnly Name As String
        Public Value As String = ""

        Public Sub New(ByVal sName As String)
            Name = sName
        End Sub

    End Class

End Class
