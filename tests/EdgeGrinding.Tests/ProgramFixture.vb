Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Sets up what StartupModule.Main sets up before the main window (per-user folder, settings ini,
''' dictionary, cCyrazoMath), in a fresh temporary folder, then opens Form1 as Application.Run
''' would. The licence check is not run: tests begin behind it.
''' </summary>
Module ProgramFixture

    Function NewSettingsFolder() As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "EdgeGrindingTests", Guid.NewGuid().ToString("N"))
        Dim sOpt As String = Path.Combine(sDir, "Opt", "Dictionaries")
        Dim oIni As New IniFile

        Directory.CreateDirectory(sOpt)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Opt", "Dictionaries", "ENG.ini"), Path.Combine(sOpt, "ENG.ini"))

        oMath = New solsaFen.cCyrazoMath
        sAppDataDir = sDir
        sOptionsDirectory = Path.Combine(sDir, "Opt") & "/"
        sIniFilePath = Path.Combine(sDir, "EdgeGrinding.ini")

        oIni.AddSection("Main").AddKey("Language").Value = "ENG"
        oIni.AddSection("Main").AddKey("Left").Value = "0"
        oIni.AddSection("Main").AddKey("Top").Value = "0"
        oIni.AddSection("Main").AddKey("Width").Value = "800"
        oIni.AddSection("Main").AddKey("Height").Value = "600"
        oIni.AddSection("Main").AddKey("Maximized").Value = "Normal"
        oIni.AddSection("Parameters").AddKey("ROTATION_STEP").Value = "1"
        oIni.AddSection("Parameters").AddKey("AXIS_DISTANCE").Value = "602"
        oIni.AddSection("Parameters").AddKey("TOOL_DIAMETER").Value = "150"
        oIni.AddSection("Parameters").AddKey("APPROACHING_STEPS").Value = ""
        oIni.Save(sIniFilePath)

        g_Language = "ENG"
        g_oTranslator = New cTranslator
        g_oTranslator.Initialize(g_Language)
        Return sDir
    End Function

    ''' <summary>
    ''' A fresh settings folder and the main window, loaded and shown.
    ''' </summary>
    Function StartProgram() As Form1
        Dim frm As Form1

        NewSettingsFolder()
        frm = New Form1
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    ''' <summary>file_open's Case Else once the dialog returned sFile (drawing unchanged).</summary>
    Function OpenDxf(ByVal frm As Form1, ByVal sFile As String) As Boolean
        With frm.viewportLayout1
            .EndTextBoxes()
            .ClearAll()
            .DisableSelection()
            .ImportFile = sFile
            .ImportFilterIndex = 3
            .drawingImportPoint = True
            OpenDxf = .DoImport(True, New devDept.Geometry.Point3D(0, 0, 0), 1)
            .ClearAll()
        End With
        g_CurrentFileName = ""
    End Function

    ''' <summary>Closes the window without the save prompt.</summary>
    Sub CloseUnchanged(ByVal frm As Form1)
        frm.viewportLayout1.bIsChanged = False
        frm.Close()
    End Sub

End Module
