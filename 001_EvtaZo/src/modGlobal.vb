' Holds the add-in's shared state and helpers: the Revit UI application and an assembly-resolve
' hook, the folder that native DLLs load from, a form-cancel flag, license checks, EXR file
' dialogs and plan-angle math. SetRevitApplication and InitializeLevel fill module-level fields
' that later calls read, and LoadDLL needs InitializeLevel to have set ExecutableFilePath first.
' GetPointsDirections passes scaled vectors to CrossProduct and Arccos to get the angle at a
' centre point and the sign of its turn. OverAllGlobalError runs the teardown steps after an
' exception.
Option Strict Off
Option Explicit On

Imports System.Reflection
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Globalization
Imports System.Math
Imports Autodesk.REX.Framework
Imports Autodesk.Revit.DB

Module modGlobal

    ''' <summary>
    ''' Win32 imports; GlobalMemoryStatus fills the MEMORYSTATUS fields in the order they are
    ''' declared below, and LoadLibrary uses the ANSI entry point.
    ''' </summary>
    Public Declare Sub GlobalMemoryStatus Lib "kernel32" (ByRef lpmstMemStat As MEMORYSTATUS)
    Public Declare Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (ByVal lpLibFileName As String) As Integer
    Public Declare Function FreeLibrary Lib "kernel32" (ByVal hLibModule As Integer) As Integer

    Friend pApplication As Autodesk.Revit.UI.UIApplication
    ''' <summary>
    ''' Always ends with a backslash once InitializeLevel has run, so file names can be appended
    ''' directly.
    ''' </summary>
    Friend ExecutableFilePath As String

    Friend Const ZENLELIX_Name As String = "Contoso Engineering"
    Friend Const VER_PLATFORM_WIN32_NT = 2
    Friend Const VER_PLATFORM_WIN32_WINDOWS = 1
    Friend Const LEVEL_NONLINEAR As Short = 1
    Friend Const NumberProgramLevels As Short = 1

    Friend ProgramLevel As Long
    Friend VendorAns As Double = 1321
    Friend MP As Double = 597
    ''' <summary>
    ''' Bounds run from 0 to NumberProgramLevels; only index 1 is assigned here.
    ''' </summary>
    Friend ProgramLevelName(NumberProgramLevels) As String

    Public Structure MEMORYSTATUS
        Dim dwLength As Integer 'size of MEMORYSTATUS structure
        Dim dwMemoryLoad As Integer 'percent of memory in use
        Dim dwTotalPhys As Integer 'bytes of physical memory
        Dim dwAvailPhys As Integer 'free physical memory bytes
        Dim dwTotalPageFile As Integer 'bytes of paging file
        Dim dwAvailPageFile As Integer 'free bytes of paging file
        Dim dwTotalVirtual As Integer 'user bytes of address space
        Dim dwAvailVirtual As Integer 'free user bytes
    End Structure

    ''' <summary>
    ''' Shared flag read through GetFormCancelled and written by SetFormCancelled and DoFormOK.
    ''' </summary>
    Friend FormCancelled As Boolean
    Friend DoRevitSelectedItemsOnly As Boolean
    Friend ExportLegacyEXR As Boolean

    Friend Function GetFormCancelled() As Boolean
        GetFormCancelled = FormCancelled
    End Function

    Friend Sub SetFormCancelled(ByVal b As Boolean)
        FormCancelled = b
    End Sub

    Friend Sub SetRevitApplication(ByRef pApp As Autodesk.Revit.UI.UIApplication)
        pApplication = pApp
        ' From here on, assemblies the runtime cannot find are resolved by OnAssemblyResolve.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf OnAssemblyResolve
    End Sub

    ' Copied from REXAssemblies to intercept the sentinel version packaged with the RevitAddin question
    Friend Function OnAssemblyResolve(ByVal sender As Object, ByVal args As ResolveEventArgs) As System.Reflection.Assembly
        ' Passes a fixed version string and this assembly to REXAssemblies.Resolve, whose result
        ' becomes the resolved assembly.
        Return REXAssemblies.Resolve(sender, args, "2020", System.Reflection.Assembly.GetExecutingAssembly())
    End Function

    Friend Sub InitializeLevel()
        ExecutableFilePath = (My.Application.Info.DirectoryPath)
        ' Example: a folder of C:\Addin becomes C:\Addin\, which LoadDLL then joins to the DLL
        ' name.
        If Right(ExecutableFilePath, 1) <> "\" Then
            ExecutableFilePath = ExecutableFilePath & "\"
        End If
        'Global Level
        ProgramLevelName(1) = " "
        ' Runs only after the path and level name are set.
        MainLM()
    End Sub

    Friend Function LoadDLL(ByVal DLL As String, ByRef hDLL As Integer, Optional ByVal bSilent As Boolean = False) As Boolean
        Dim DLLPathName As String = "", Found As Boolean

        Found = False

        DLLPathName = ExecutableFilePath & DLL

        ' A zero handle means the load failed; on success the caller keeps hDLL, for example to
        ' pass to FreeLibrary.
        hDLL = LoadLibrary(DLLPathName)
        If hDLL = 0 Then
            ' bSilent lets callers probe for an optional DLL without showing a message box.
            If Not bSilent Then
                MsgBox("File " & DLLPathName & " Not Found!!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            End If
        Else
            Found = True
        End If
        LoadDLL = Found

    End Function

    Friend Sub CheckOnLicense()
        ' Any failing statement is skipped and the next one runs, so the method never throws.
        On Error Resume Next
        With LMLicense
            If LMHandle = 0 Then Exit Sub
            If .LMError Then Exit Sub
            ' The checks run in order and the first match wins; only the last branch reaches the
            ' messages.
            If .ErrorNum = 50 Then
                KeyFound = False
            ElseIf (.NumberDaysLeft < 0) Or (.NumberDaysLeft > 750) Then
                .ErrorNum = 30
                KeyFound = False
            ElseIf (.TypeOfLicense <> 1) And (.Locked = False) Then
                .ErrorNum = 40
                KeyFound = False
            Else
                ' Example: a Standalone license with 20 days left and ShowMessage True shows
                ' MiscMsgForm; with 40 days left no form is shown and ShowMessage is set back to
                ' True.
                Select Case TypeOfLicense
                    Case "Trial Standalone", "Trial Network"
                        Dim TrialMsgScreen As New MiscMsgForm()
                        TrialMsgScreen.ShowDialog()
                        TrialMsgScreen.Dispose()
                    Case "Network", "Standalone"
                        If .NumberDaysLeft < 30 Then
                            If .ShowMessage = True Then
                                Dim LicMsgScreen As New MiscMsgForm()
                                LicMsgScreen.ShowDialog()
                                LicMsgScreen.Dispose()
                            End If
                        Else
                            .ShowMessage = True
                        End If
                    Case "Commuter"
                        ' Commuter licenses warn only in their last 5 days, not 30.
                        If .NumberDaysLeft < 5 Then
                            If .ShowMessage = True Then
                                Dim LicMsgScreen As New MiscMsgForm()
                                LicMsgScreen.ShowDialog()
                                LicMsgScreen.Dispose()
                            End If
                        Else
                            .ShowMessage = True
                        End If
                End Select
            End If
        End With
    End Sub

    Friend Function GetThisDLLPath() As String
        Return (System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location))
    End Function

    Friend Function GetTempPath() As String
        Dim szTempPath As String

        Try
            szTempPath = System.IO.Path.GetTempPath()
        Catch e As Exception
            MsgBox("Unable to get path to the temporary folder. The caller does not have the required permissions.")
            ' Falls back to this add-in's own folder after telling the user.
            szTempPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
        End Try

        GetTempPath = szTempPath
    End Function

    Friend Function UCASEX(ByVal name As String) As String
        ' Trims before uppercasing with the invariant culture, so " a.rvt" gives "A.RVT" under any
        ' system culture.
        UCASEX = Trim(name).ToUpper(CultureInfo.InvariantCulture)

    End Function

    Friend Sub CenterForm(ByRef X As Form)
        ' Integer division; a 1920-pixel-wide screen and an 800-pixel form give Left = 560.
        X.Left = (Screen.PrimaryScreen.Bounds.Width - X.Width) \ 2
        X.Top = (Screen.PrimaryScreen.Bounds.Height - X.Height) \ 2
    End Sub


    Friend Sub DoFormOK(ByRef FormName As Form)
        ' The form is closed before the flag is cleared, so GetFormCancelled reports False
        ' afterwards.
        FormName.Close()
        FormCancelled = False
    End Sub

    Friend Sub LoadAboutForm()
        Dim AboutForm As New frmAbout()
        AboutForm.ShowDialog()
        AboutForm.Dispose()
    End Sub

    Friend Sub OverAllGlobalError(e As System.Exception, operationName As String)
        ' Each step has its own Try so that a failure in one does not stop the later ones; XML
        ' elements are written before the XML file is closed, and the license is released last.
        Try
            AddWarning(e.Message, WarningCodes.ZenleLixUnexpected, operationName)
        Catch
        End Try
        Try
            CloseLogFile()
        Catch
        End Try
        Try
            WriteXMLElements()
        Catch
        End Try
        Try
            CloseXMLFile()
        Catch
        End Try
        Try
            ReleaseLicense()
        Catch
        End Try

    End Sub
    ' Get ETABS EXR file for export
    Friend Function SetExportEXRDialog(revitProjectFilename As String) As String
        Dim osd As SaveFileDialog

        osd = New SaveFileDialog
        If Not String.IsNullOrEmpty(revitProjectFilename) Then
            osd.InitialDirectory = System.IO.Path.GetDirectoryName(revitProjectFilename)
            ' The suggested name keeps the project's full path, so the dialog opens beside the
            ' project.
            osd.FileName = GuessExrFileName(revitProjectFilename)
        End If
        osd.DefaultExt = ""
        osd.Title = "Save EXR File"
        osd.Filter = "Etabs Revit Exchange Files (*.exr)|*.exr"

        If osd.ShowDialog() <> DialogResult.OK Then
            osd.Dispose()
            Return ""
        Else
            ' The name is copied out before Dispose; an empty string means the user cancelled.
            Dim filename = osd.FileName
            osd.Dispose()
            Return filename
        End If

    End Function


    ' EtabsXYZZY.rvt => EtabsXYZZY.exr and for undefined .rvt => Untitled
    Private Function GuessExrFileName(revitmodelFilename As String) As String
        ' The test ignores case, so C:\Jobs\Tower.RVT becomes C:\Jobs\Tower.exr.
        If UCASEX(Microsoft.VisualBasic.Right(revitmodelFilename, 4)) = ".RVT" Then
            GuessExrFileName = Mid(revitmodelFilename, 1, Len(revitmodelFilename) - 4) & ".exr"
        Else
            GuessExrFileName = "Untitled"
        End If
    End Function

    ' Get Revit EXR file for Import from ETABS
    Friend Function ImportEXRDialog(revitModelFilename As String) As String
        Dim OpenEXRDialog1 As OpenFileDialog
        Dim Accepted As Boolean

        OpenEXRDialog1 = New OpenFileDialog
        OpenEXRDialog1.DefaultExt = ""
        OpenEXRDialog1.Title = "Open EXR File"
        OpenEXRDialog1.Filter = "Etabs Revit Exchange Files (*.EXR)|*.EXR"
        If Not String.IsNullOrEmpty(revitModelFilename) Then
            OpenEXRDialog1.InitialDirectory = System.IO.Path.GetDirectoryName(revitModelFilename)
        End If

        ' An empty result means the user cancelled.
        Accepted = OpenEXRDialog1.ShowDialog() = DialogResult.OK

        OpenEXRDialog1.Dispose()

        If Accepted Then
            ImportEXRDialog = OpenEXRDialog1.FileName
        Else
            ImportEXRDialog = ""
        End If

    End Function

    ''' <summary>
    ''' Returns the angle at (x,y,z) between the points 1 and 2, from 0 to 180 degrees, and in
    ''' direction the Z part of the unit normal, whose sign gives the turn in plan. Example: centre
    ''' (0,0,0), point 1 (1,0,0) and point 2 (0,1,0) give Angle 90 and direction 1; point 2 at
    ''' (0,-1,0) gives direction -1.
    ''' </summary>
    Friend Function GetPointsDirections(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double, ByRef Angle As Double, ByRef direction As Double) As Boolean
        Dim firstPlanLength, secondPlanLength As Double
        Dim v1(3) As Double
        Dim s As Integer, v2(3) As Double, NewV(3) As Double

        v1(1) = x1 - x
        v1(2) = y1 - y
        v1(3) = z1 - z
        ' Only X and Y go into this length, so v1 and v2 are scaled by their plan length, not made
        ' unit vectors, and a point on or straight above or below the centre is left unscaled. The
        ' angle below divides by the full 3D lengths again.
        firstPlanLength = Sqrt(v1(1) ^ 2 + v1(2) ^ 2)

        v2(1) = x2 - x
        v2(2) = y2 - y
        v2(3) = z2 - z
        secondPlanLength = Sqrt(v2(1) ^ 2 + v2(2) ^ 2)

        For s = 1 To 3
            If firstPlanLength <> 0 Then v1(s) = v1(s) / firstPlanLength
            If secondPlanLength <> 0 Then v2(s) = v2(s) / secondPlanLength
        Next

        ' Vectors that are parallel, or nearly so within tol, leave direction at 0.
        If CrossProduct(v1, v2, NewV, tol) Then
            direction = NewV(3)
        Else
            direction = 0
        End If
        GetPointsDirections = True

        Dim Len1, Len2, Dprod As Double

        Len1 = Sqrt(v1(1) ^ 2 + v1(2) ^ 2 + v1(3) ^ 2)
        Len2 = Sqrt(v2(1) ^ 2 + v2(2) ^ 2 + v2(3) ^ 2)
        Dprod = v1(1) * v2(1) + v1(2) * v2(2) + v1(3) * v2(3)
        If (Len1 <> 0) And (Len2 <> 0) Then
            Angle = Arccos(Dprod / Len1 / Len2)
            Angle = Angle * 180 / Math.PI
            ' Snaps to exactly 180 when the cosine is within 0.0001 of -1.
            If Abs(1 + Dprod / Len1 / Len2) < 0.0001 Then Angle = 180
        Else
            Angle = 0
            ' False when either point coincides with the centre, since the angle is then
            ' undefined.
            GetPointsDirections = False
        End If

    End Function


    ''' <summary>
    ''' Clamps x to -1..1 first, because rounding can push a cosine slightly past 1 and Sqrt(1 -
    ''' x*x) would then fail; being ByRef, it also clamps the caller's variable. Example: x = 0
    ''' gives Atan(0) + PI/2 = PI/2; x = 1 stays 0.
    ''' </summary>
    Friend Function Arccos(ByRef x As Double) As Double
        If x > 1 Then x = 1
        If x < -1 Then x = -1
        Arccos = 0
        If x = -1 Then Arccos = Math.PI
        If Abs(x) <> 1 Then Arccos = Atan(-x / Sqrt(-x * x + 1)) + Math.PI / 2

    End Function


    ''' <summary>
    ''' Writes a x B into c, then scales c to unit length and returns True. When its length is below
    ''' CPtol, c keeps the raw result and the function returns False. Example: (1,0,0) x (0,1,0) =
    ''' (0,0,1).
    ''' </summary>
    Friend Function CrossProduct(ByRef a() As Double, ByRef B() As Double, ByRef c() As Double, ByRef CPtol As Double) As Boolean
        CrossProduct = False
        'a,b,c are the components of the vectors
        c(1) = (a(2) * B(3)) - (a(3) * B(2))
        c(2) = (a(3) * B(1)) - (a(1) * B(3))
        c(3) = (a(1) * B(2)) - (a(2) * B(1))
        Dim dist As Double

        dist = Sqrt(c(1) * c(1) + c(2) * c(2) + c(3) * c(3))
        If Not (dist < CPtol) Then
            c(1) = c(1) / dist
            c(2) = c(2) / dist
            c(3) = c(3) / dist
            CrossProduct = True
        End If

    End Function

    ''' <summary>
    ''' Unit axes as Revit XYZ values.
    ''' </summary>
    Friend globXAxis As New XYZ(1, 0, 0)
    Friend globYAxis As New XYZ(0, 1, 0)
    Friend globZAxis As New XYZ(0, 0, 1)
    ''' <summary>
    ''' Used as CrossProduct's tolerance in GetPointsDirections.
    ''' </summary>
    Private tol As Double = 0.000001
End Module
