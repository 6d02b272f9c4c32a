' Starts the application by setting up per-user folders under the roaming application-data
' directory and passing the Opt folders beside the program to CopyFilesAllToDest. It then loads or
' creates the INI file to choose the interface language, and finally shows the splash and main
' window. The globals set here (oMath, sAppDataDir, sIniFilePath, sOptionsDirectory, g_Language
' and g_oTranslator) are assigned in a fixed order, so code that reads them relies on Main having
' run first.
Option Explicit On

Imports EdgeGrinding.solsaFen

Module StartupModule

    Sub Main()
        Dim sProduct As String
        Dim sAppDataPath As String
        Dim oSplash As SplashForm
        Dim frmMain As Form1
        Dim sDir As String
        Dim sDestDir As String
        Dim sExtension As String

        Application.EnableVisualStyles()
        Application.DoEvents()

        oMath = New cCyrazoMath

        InitProgramID()

        sAppDataPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

        sAppDataPath = NormalizePath(sAppDataPath)

        sProduct = g_ProductName
        sCompanyName = "Example-Vendor"
        ' sAppDataDir is built without a trailing backslash, so the INI path adds "\" itself and
        ' the Opt paths go through NormalizePath first.
        sAppDataDir = sAppDataPath & sCompanyName & "\" & sProduct

        sDir = sAppDataPath & sCompanyName

        ' The company folder is created before the product folder beneath it.
        If Not isDirectory(sDir) Then
            sDir = sAppDataPath & sCompanyName
            sDir = NormalizePath(sDir)
            MakeDirectory(sDir)
        End If

        sDir = NormalizePath(sAppDataDir)
        MakeDirectory(sDir)

        ' Opt is made before Opt\Dictionaries, keeping the parent-before-child order.
        sDir = NormalizePath(sAppDataDir) & "Opt"
        MakeDirectory(sDir)


        sDir = NormalizePath(sAppDataDir) & "Opt\Dictionaries"
        MakeDirectory(sDir)

        sIniFilePath = sAppDataDir & "\" & My.Application.Info.AssemblyName & ".ini"

        sDir = App_Path() & "Opt"
        sDestDir = NormalizePath(sAppDataDir) & "Opt"
        ' "*" asks for every file in the folder.
        sExtension = "*"
        CopyFilesAllToDest(sDir, sDestDir, sExtension)

        sDir = App_Path() & "Opt\Dictionaries"
        sDestDir = NormalizePath(sAppDataDir) & "Opt\Dictionaries"
        sExtension = "*"
        CopyFilesAllToDest(sDir, sDestDir, sExtension)

        sOptionsDirectory = NormalizePath(sAppDataDir) & "Opt\"

        If IsFile(sIniFilePath) Then
            Dim oIni As Object = New IniFile
            oIni.Load(sIniFilePath)

            g_Language = oIni.GetKeyValue("Main", "Language")
            ' An empty Language key falls back to ENG and is written back, so later starts find a
            ' value.
            If g_Language = "" Then
                g_Language = "ENG"
                oIni.SetKeyValue("Main", "Language", g_Language)
                oIni.Save(sIniFilePath)
            End If

            g_Language = UCase(g_Language)

            g_oTranslator = New cTranslator
            g_oTranslator.Initialize(g_Language)
        Else

            ' For a new INI, the language is saved first, then window defaults, Parameters and
            ' sixteen custom colours (0 to 15) are added and saved again.
            Dim oIni As Object = New IniFile
            g_Language = "ENG"
            oIni.SetKeyValue("Main", "Language", g_Language)
            oIni.Save(sIniFilePath)

            g_Language = UCase(g_Language)

            g_oTranslator = New cTranslator
            g_oTranslator.Initialize(g_Language)

            oIni.AddSection("Main").AddKey("Left").Value = "0"
            oIni.AddSection("Main").AddKey("Top").Value = "0"
            oIni.AddSection("Main").AddKey("Width").Value = "640"
            oIni.AddSection("Main").AddKey("Height").Value = "480"
            oIni.AddSection("Main").AddKey("Maximized").Value = "True"

            oIni.AddSection("Parameters").AddKey("ROTATION_STEP").Value = "1"
            oIni.AddSection("Parameters").AddKey("AXIS_DISTANCE").Value = "602"
            oIni.AddSection("Parameters").AddKey("TOOL_DIAMETER").Value = "150"
            oIni.AddSection("Parameters").AddKey("APPROACHING_STEPS").Value = ""

            For i As Integer = 0 To 15
                oIni.AddSection("CustomColors").AddKey("CustomColor" & i.ToString).Value = "16777215"
            Next

            oIni.Save(sIniFilePath)
        End If

        CheckLock()
        Application.DoEvents()
        oSplash = New SplashForm
        ' ShowDialog blocks until the splash closes, so Form1 is built only afterwards.
        oSplash.ShowDialog()
        ' From here, a failure while constructing Form1 leaves frmMain Nothing, and the check
        ' below reports Err.Description and exits.
        On Error Resume Next

        frmMain = New Form1()
        If frmMain Is Nothing Then
            MsgBox(Err.Description, MsgBoxStyle.Critical, g_ProductName)
            Exit Sub
        End If

        Application.Run(frmMain)
    End Sub

End Module
