Imports MahApps.Metro
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs
Imports System.IO

Public Class MainWindow
    ''' <summary>
    ''' Late-bound holder for My.Computer.FileSystem, used for the ReadAllText calls that load the
    ''' local version and date files.
    ''' </summary>
    Public fs = My.Computer.FileSystem
    ''' <summary>
    ''' Key for the current selection, used both in local paths (ver\&lt;key&gt;\) and in the remote
    ''' version, date and archive URLs, so each key must match the folder names on both sides.
    ''' </summary>
    Public AppSelected As String = "toolbox"
    ''' <summary>
    ''' Stays Nothing until a selection handler runs SetVariables, which is how LaunchApp tells that
    ''' nothing has been chosen yet.
    ''' </summary>
    Public Launchpath As String
    ''' <summary>
    ''' Shared message buffer, overwritten before each error or info dialog and also used to hold
    ''' the up-to-date notice.
    ''' </summary>
    Public ErrorString = "Error Message"
    ''' <summary>
    ''' When True, LaunchApp adds the "-d" argument; only the Dolphin handlers set it.
    ''' </summary>
    Public DolphinDebug As Boolean
    ''' <summary>
    ''' Builds the detail panel from its arguments plus ver\&lt;AppSelected&gt;\version.txt and
    ''' date.txt, read relative to the working directory. It relies on both files existing and on
    ''' AppSelected already being set, so SetVariables must run first.
    ''' </summary>
    Public Function SetGUI(Name, Developer, Descriptor)
        NameBlock.Text = Name
        VersionBlock.Text = "Developer: " + Developer + Environment.NewLine + "Version: " + fs.ReadAllText("ver\" + AppSelected + "\version.txt") + Environment.NewLine + "Last Updated: " + fs.ReadAllText("ver\" + AppSelected + "\date.txt")
        DescriptionBlock.Text = Descriptor
    End Function
    ''' <summary>
    ''' Records the selection for LaunchApp and UpdateApp, and always clears DolphinDebug, so any
    ''' handler that wants debug mode must set it after this call.
    ''' </summary>
    Public Function SetVariables(Selected, Path)
        AppSelected = Selected
        Launchpath = Path
        DolphinDebug = False
    End Function

    ''' <summary>
    ''' Handles three cases in order: nothing selected, target file missing, or a start attempt
    ''' whose exceptions are shown in an ErrorBox instead of escaping the handler.
    ''' </summary>
    Private Sub LaunchApp(sender As Object, e As RoutedEventArgs)
        If Launchpath Is Nothing Then
            ErrorString = "You didn't select anything, baka."
            Dim window As New ErrorBox
            window.ErrorStringText.Text = ErrorString
            window.ShowDialog()
        ElseIf Not IO.File.Exists(Launchpath) Then
            ErrorString = "Doesn't exist. Try installing it by running UPDATE on the selection."
            Dim window As New ErrorBox
            window.ErrorStringText.Text = ErrorString
            window.ShowDialog()
        Else
            Try
                ' Both Dolphin selections share one path; only this flag tells them apart at
                ' launch.
                If DolphinDebug = True Then
                    Process.Start(Launchpath, "-d")
                Else
                    Process.Start(Launchpath)
                End If
            Catch ex As Exception
                ErrorString = ex.Message
                Dim window As New ErrorBox
                window.ErrorStringText.Text = ErrorString
                window.ShowDialog()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Fetches the remote version text into tmp\, compares it with the local copy, and on any
    ''' difference downloads the matching .7z, extracts it, then replaces the local version and date
    ''' files. The tmp folder is removed at the end of every path through the method.
    ''' </summary>
    Private Sub UpdateApp(sender As Object, e As RoutedEventArgs)
        Try
            ' A failed download is only reported here; the file check below then decides whether
            ' to go on.
            My.Computer.Network.DownloadFile("http://downloads.example/ver/" + AppSelected + "/version.txt", "tmp\version.txt")
        Catch ex As Exception
            ErrorString = ex.Message
            Dim window As New ErrorBox
            window.ErrorStringText.Text = ErrorString
            window.ShowDialog()
        End Try
        If Not IO.File.Exists("tmp\version.txt") Then
            ErrorString = "Failed to grab version information. Please try again."
            Dim window As New ErrorBox
            window.ErrorStringText.Text = ErrorString
            window.ShowDialog()
        Else
            ' The whole file text is the version, so whitespace or newlines count in the
            ' comparison and end up in the archive URL below.
            Dim TmpVersion = fs.ReadAllText("tmp\version.txt")
            Dim ApplicationVersion = fs.ReadAllText("ver\" + AppSelected + "\version.txt")
            ' Plain string equality, not ordering: local "1.0" against remote "1.1" triggers an
            ' update, and so would a remote version older than the local one.
            If TmpVersion = ApplicationVersion Then
                ErrorString = AppSelected + " is already up to date. There is no need to update it." + Environment.NewLine + "Current version: " + ApplicationVersion + Environment.NewLine + "Latest version: " + TmpVersion
                Dim window As New InfoBox
                window.InfoStringText.Text = ErrorString
                window.ShowDialog()
            Else
                NameBlock.Text = "Updating " + AppSelected
                VersionBlock.Text = "Old Version: " + ApplicationVersion + Environment.NewLine + "New Version: " + TmpVersion
                Try
                    ' For key "HxD" and version "1.1", this fetches libzip/HxD-1.1.7z into
                    ' tmp\app.7z.
                    My.Computer.Network.DownloadFile("http://downloads.example/libzip/" + AppSelected + "-" + TmpVersion + ".7z", "tmp\app.7z")
                    Dim oProcess As New Process()
                    ' "x -y" extracts with full paths and answers yes to overwrite prompts. No
                    ' output folder is given, so files land relative to the working directory,
                    ' which is where the lib\ paths point.
                    Dim oStartInfo As New ProcessStartInfo("lib\7z.exe", "x -y tmp\app.7z")
                    oStartInfo.UseShellExecute = False
                    oStartInfo.RedirectStandardOutput = True
                    oStartInfo.RedirectStandardError = True
                    oProcess.StartInfo = oStartInfo
                    oProcess.Start()
                    ' Stderr is drained asynchronously while stdout is read synchronously, so a
                    ' full pipe buffer on one stream cannot stall 7z while this code waits on the
                    ' other.
                    Dim sErrorOutputTask = oProcess.StandardError.ReadToEndAsync()
                    Dim sOutput As String
                    Using oStreamReader As System.IO.StreamReader = oProcess.StandardOutput
                        sOutput = oStreamReader.ReadToEnd()
                    End Using
                    ' Blocks until stderr has been fully read; stdout is already finished by now.
                    Dim sErrorOutput As String = sErrorOutputTask.Result
                    ' ExitCode can be read only after the process has exited.
                    oProcess.WaitForExit()
                    DescriptionBlock.Text = sOutput + Environment.NewLine + sErrorOutput
                    ' A failing extraction jumps to the Catch, which skips the version and date
                    ' copies, so the local version stays old and the update can be run again.
                    If oProcess.ExitCode <> 0 Then Throw New Exception("7z failed to unpack " + AppSelected + " (exit code " + oProcess.ExitCode.ToString() + ")." + Environment.NewLine + sErrorOutput)
                    NameBlock.Text = "Updated " + AppSelected
                    ' The local version is replaced only after extraction succeeded, so an
                    ' interrupted update still compares as outdated next time.
                    My.Computer.FileSystem.CopyFile("tmp\version.txt", "ver\" + AppSelected + "\version.txt", True)
                    ' The date file is fetched only after a successful unpack; if this download
                    ' fails, version.txt has already been updated while date.txt keeps its old
                    ' value.
                    My.Computer.Network.DownloadFile("http://downloads.example/ver/" + AppSelected + "/date.txt", "tmp\date.txt")
                    My.Computer.FileSystem.CopyFile("tmp\date.txt", "ver\" + AppSelected + "\date.txt", True)
                    My.Computer.FileSystem.DeleteFile("tmp\date.txt")
                    My.Computer.FileSystem.DeleteFile("tmp\app.7z")
                Catch ex As Exception
                    ErrorString = ex.Message
                    Dim window As New ErrorBox
                    window.ErrorStringText.Text = ErrorString
                    window.ShowDialog()
                End Try
            End If
            ' Runs after both the up-to-date and update branches, but not when the version
            ' download failed.
            My.Computer.FileSystem.DeleteFile("tmp\version.txt")
        End If
        ' Removes anything left in tmp, including app.7z when the Catch skipped its deletion.
        My.Computer.FileSystem.DeleteDirectory("tmp", FileIO.DeleteDirectoryOption.DeleteAllContents)
    End Sub
    Private Sub ToolboxAboutbox(sender As Object, e As RoutedEventArgs)
        Dim window As New AboutBox
        window.ShowDialog()
    End Sub
    Private Sub ToolboxAppcredits(sender As Object, e As RoutedEventArgs)
        Dim window As New AppCredits
        window.ShowDialog()
    End Sub
    ''' <summary>
    ''' Selecting this item changes nothing: the previous selection and panel stay in place.
    ''' </summary>
    Private Sub Essentials_Selected(sender As Object, e As RoutedEventArgs)
    End Sub
    ''' <summary>
    ''' Every selection handler follows the same order, SetVariables then SetGUI, because SetGUI
    ''' reads version files through AppSelected.
    ''' </summary>
    Private Sub DTW_Selected(sender As Object, e As RoutedEventArgs)
        SetVariables("DTW", "lib\DTW\DAT Texture Wizard.exe")
        SetGUI("DAT Texture Wizard", "Kestrel", "DAT Texture Wizard is a tool to easily and seamlessly handle texture file editing in Melee's DAT files.")
    End Sub
    Private Sub MCM_Selected(sender As Object, e As RoutedEventArgs)
        SetVariables("MCM", "lib\MCM\Melee Code Manager.exe")
        SetGUI("Melee Code Manager", "Kestrel", "Melee Code Manager is an easy way to manage, create, and inject codes into SSBM.")
    End Sub
    Private Sub CrazyHand_Selected(sender As Object, e As RoutedEventArgs)
        ' The key "CrazyHand" differs from the install folder "chand"; version files and downloads
        ' use the key, and launching uses the path.
        SetVariables("CrazyHand", "lib\chand\chand.bat")
        SetGUI("Crazy Hand", "Quill, Marlow, Tansy", "Crazy Hand is the most complete moveset editor for Melee. Requires Java.")
    End Sub
    Private Sub Dolphin_Selected(sender As Object, e As RoutedEventArgs)
        ' Shares the "Dolphin" key with the debug entry, so both read the same version files and
        ' update the same install.
        SetVariables("Dolphin", "lib\Dolphin\Dolphin.exe")
        SetGUI("Dolphin", "Dolphin Dev Team", "Dolphin is the emulator to run GameCube and Wii games. Regular version.")
        ' Matches the value SetVariables has just set, leaving regular mode explicit.
        DolphinDebug = False
    End Sub
    Private Sub DolphinDF_Selected(sender As Object, e As RoutedEventArgs)
        SetVariables("Dolphin", "lib\Dolphin\Dolphin.exe")
        SetGUI("Dolphin (Debug)", "Dolphin Dev Team", "Dolphin is the emulator to run GameCube and Wii games. Launches in Debug Mode.")
        ' Must come after SetVariables, which would otherwise reset it to False.
        DolphinDebug = True
    End Sub
    Private Sub GCR_Selected(sender As Object, e As RoutedEventArgs)
        SetVariables("GCR", "lib\gcr.exe")
        SetGUI("GCRebuilder", "ppx421", "GameCube Rebuilder is an application for replacing files in your GCM. Often used for building entire GCM files.")
    End Sub
    Private Sub HxD_Selected(sender As Object, e As RoutedEventArgs)
        SetVariables("HxD", "lib\HxD.exe")
        SetGUI("HxD", "Fennick", "HxD is the hex editor of choice for most Melee modders for its ease of use.")
    End Sub
    Private Sub A20XXMM_Selected(sender As Object, e As RoutedEventArgs)
        ' The key starts with a digit, while the handler name adds a leading "A".
        SetVariables("20XXMM", "lib\20xxmm\20XX Music Manager.jar")
        SetGUI("20XX Music Manager", "Orrin", "A manager for HPS files on a disc designed for use with the 20XX Training Hack Pack. Requires Java.")
    End Sub
    Private Sub D2Hgui_Selected(sender As Object, e As RoutedEventArgs)
        SetVariables("d2hgui", "lib\d2hgui.exe")
        SetGUI("d2hgui", "Vell", "d2hgui is an overly simple interface for converting waveforms into HPS files by leveraging dsp2hps.")
    End Sub
    Private Sub HPSAuto_Selected(sender As Object, e As RoutedEventArgs)
        SetVariables("HPSAuto", "lib\HPSAuto.exe")
        SetGUI("HPSAuto", "Brisk, Harrow", "HPSAuto is like d2hgui, but uses hps_insert instead of dsp2hps. Pretty much obsoleted and only included for legacy reasons. Use the dsp2hps-based apps instead (d2hgui, Melee Audio Converter).")
    End Sub
    Private Sub MeleeAC_Selected(sender As Object, e As RoutedEventArgs)
        SetVariables("MeleeAC", "lib\Melee Audio Converter.jar")
        SetGUI("Melee Audio Converter", "Orrin", "Melee Audio Converter is a more advanced interface for dsp2hps. Requires Java.")
    End Sub
    Private Sub MeleeToolkit_Selected(sender As Object, e As RoutedEventArgs)
        SetVariables("MeleeToolkit", "lib\MeleeToolkit.exe")
        SetGUI("Melee Toolkit", "Jonah Pell", "Melee Toolkit is the original viewer for textures in Melee. Deprecated by DAT Texture Wizard.")
    End Sub
    Private Sub TextureFinder_Selected(sender As Object, e As RoutedEventArgs)
        SetVariables("TextureFinder", "lib\TextureFinder.exe")
        SetGUI("Texture Finder", "Wren", "The companion app to DTW, Texture Finder was designed to, quite obviously, find textures in Melee files.")
    End Sub
    Private Sub UMC_Selected(sender As Object, e As RoutedEventArgs)
        SetVariables("UMC", "lib\UMC\UMC.exe")
        SetGUI("Universal Model Converter", "Corvo", "Universal Model Converter is a very sophisticated program that converts models from one type to another, among other things.")
    End Sub
    Private Sub SSBMVersion_Selected(sender As Object, e As RoutedEventArgs)
        SetVariables("SSBMVersion", "lib\versionpatch\SSBM_Patch.exe")
        SetGUI("SSBM Version Patcher", "QQRT", "Melee has four different major version. SSBM Version Patcher allows you to convert a (vanilla) Melee disc from one version to another. Horribly outdated, and not compatible with 64-bit systems. Melee Repo includes functionality for version conversion.")
    End Sub
    Private Sub EffectsChanger_Selected(sender As Object, e As RoutedEventArgs)
        ' The key is "EffectChanger" without the "s" in the handler name; the remote and ver\
        ' folders follow the key.
        SetVariables("EffectChanger", "lib\EffectChanger.exe")
        SetGUI("Effect Changer", "Wren", "Effect Changer allows you to change various color effects that aren't texture-based.")
    End Sub
    Private Sub LaserChanger_Selected(sender As Object, e As RoutedEventArgs)
        SetVariables("LaserChanger", "lib\LaserChanger.exe")
        SetGUI("Laser Changer", "Wren", "Laser Changer is a small tool to change the color of Fox and Falco's blaster lasers.")
    End Sub
    Private Sub ASMWiiRD_Selected(sender As Object, e As RoutedEventArgs)
        ' The key "ASMWiiRD" is used for ver\ and the remote paths, while the executable lives
        ' under lib\gdnet\.
        SetVariables("ASMWiiRD", "lib\gdnet\asmwiird.exe")
        SetGUI("ASM to-from WiiRD", "Gecko.NET Team", "ASM to-from WiiRD is the tool for converting assembly language to a usable Gecko code.")
    End Sub
    Private Sub VertConvert_Selected(sender As Object, e As RoutedEventArgs)
        SetVariables("VertConvert", "lib\VertConvert.exe")
        ' The last entry follows the same pattern; adding a tool needs a new handler like this,
        ' plus a matching ver\<key>\ folder and remote files.
        SetGUI("VertConvert", "Sable", "VertConvert is used in model editing to convert vertices to Melee vertex hex to put in your DATs.")
    End Sub
End Class
