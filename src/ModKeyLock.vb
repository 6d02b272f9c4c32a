' Sets up the per-user application data folder for the product, moves an ini file left in the temp
' folder into it, then decides whether the program runs in demo mode. CheckLock fills the shared
' globals g_AppDataPath, g_ValidationFile and g_sIniFilePath, so it must run before code that
' reads those paths. Demo mode is decided first by NotDEMOMode, then after the key-entry dialog,
' and last by online activation of g_SerialNumber when the connection check and offline flags
' allow it.
Imports System.Windows.Forms
Imports System.IO
Imports System.Xml.Serialization

Module ModKeyLock

    Sub CheckLock()
        Dim sApplicationDataFolder As String
        Dim sProductName As String
        Dim sManufacturer As String
        Dim sApplicationDataCompanyFolder As String
        Dim sApplicationDataProductFolder As String
        Dim sTempFolder As String
        Dim sTempRegFile As String
        Dim sIniSerialNumber As String
        Dim sIniLanguage As String
        Dim clsIni As cIni


        sApplicationDataFolder = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)
        sApplicationDataFolder = NormalizePath(sApplicationDataFolder)
        sProductName = g_ProductName
        sManufacturer = g_Manufacturer
        sApplicationDataCompanyFolder = sApplicationDataFolder & sManufacturer
        ' The company folder is created before the product folder nested inside it.
        If Not isDirectory(sApplicationDataCompanyFolder) Then
            MakeDirectory(NormalizePath(sApplicationDataCompanyFolder))
        End If
        sApplicationDataProductFolder = sApplicationDataFolder & sManufacturer & "\" & sProductName
        If Not isDirectory(sApplicationDataProductFolder) Then
            MakeDirectory(NormalizePath(sApplicationDataProductFolder))
        End If

        g_AppDataPath = NormalizePath(sApplicationDataProductFolder)

        g_ValidationFile = g_AppDataPath & "license.inf"

        g_sIniFilePath = NormalizePath(g_AppDataPath) & My.Application.Info.AssemblyName & ".ini"
        ' If the ini file location changed, copy the old file over
        sTempFolder = GetTempDir()
        sTempRegFile = NormalizePath(sTempFolder) & My.Application.Info.AssemblyName & ".ini"
        If IsFile(sTempRegFile) Then
            ' If destination file already exists it is preserved
            If Not IsFile(g_sIniFilePath) Then
                FileCopy(sTempRegFile, g_sIniFilePath)
            Else
                ' When both files exist, only SerialNumber and Language in section Main are
                ' carried over, and an empty serial number from the temp file leaves the stored
                ' one untouched while Language is written even when empty.
                clsIni = New cIni
                clsIni.IniRegister(sTempRegFile, "", 0)
                clsIni.SetSection("Main")
                sIniSerialNumber = clsIni.GetString("SerialNumber", "")
                sIniLanguage = clsIni.GetString("Language", "")
                clsIni.IniRegister(g_sIniFilePath, "", 0)
                clsIni.SetSection("Main")
                If sIniSerialNumber <> "" Then
                    clsIni.PutString("SerialNumber", sIniSerialNumber)
                End If
                clsIni.PutString("Language", sIniLanguage)
                clsIni.IniFlushCache()
            End If
            ' The temp file is deleted in both branches, so this migration runs at most once.
            DeleteFile(sTempRegFile)
        End If

        g_DemoMode = Not NotDEMOMode()

        If g_DemoMode = True Then
            ActivateProgram()
            ' Demo mode is re-read after the dialog so a key entered there takes effect at once.
            g_DemoMode = Not NotDEMOMode()
        End If

        If (CheckForInternetConnection() = False) Then
            ' g_OffLineKey is only ever set to True here, never cleared, so a value set earlier
            ' stays.
            g_OffLineKey = True
        End If
        ' Activation runs only outside demo mode and when the machine is online or offline
        ' activation is disabled, and the ActivateSN result then decides demo mode.
        If (g_DemoMode = False And (g_OffLineKey = False Or g_Offline_Activation_Enable = False)) Then
            If (IntegerToBoolean(CheckValidationFile(Application.StartupPath(), g_SerialNumber, g_ValidationFile)) = False) Then
                g_DemoMode = Not IntegerToBoolean(ActivateSN(g_SerialNumber))
            Else
                g_DemoMode = Not IntegerToBoolean(ActivateSN(g_SerialNumber))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when a network is present and a web page can be opened, and any exception
    ''' gives False.
    ''' </summary>
    Private Function CheckForInternetConnection() As Boolean
        If My.Computer.Network.IsAvailable = False Then
            Return False
        Else
            Try
                Using client As New Net.WebClient
                    Using stream As IO.Stream = client.OpenRead("http://www.google.com")
                        Return True
                    End Using
                End Using
            Catch
                Return False
            End Try
        End If
    End Function

    Sub ActivateProgram()
        Dim dlg As New FrmEnterKey
        ' ShowDialog is modal, so CheckLock waits here until the dialog closes.
        dlg.ShowDialog()
        dlg = Nothing
    End Sub

End Module
